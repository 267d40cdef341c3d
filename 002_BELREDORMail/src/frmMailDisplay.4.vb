' Turns the recipient entries of a mail or announcement into user and server lists and sends one
' message per server. SaveMail runs the steps in order: it validates, disables sending, fills
' _mailreadusers, _touserkey and the chat-group strings through GetAllUsersKey and GetUserkeys,
' stamps _mldate, and then calls SendMail. SendMail groups recipient keys by server into
' _mailServersList. SendMailToUser then walks those groups and calls the SendMail overload once
' per server, which is where _touserkey is read. The file also converts emoji through the page
' script in webrMail and removes recipient chips from the To and CC panels.
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Data
Imports System.Text
Imports System.Collections.Generic
Imports System.Collections
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Xml
Imports BELREDOR.User
Imports BELREDOR.Common
Imports BELREDOR.Mail.Parser
Imports System.Linq
Imports VB = Microsoft.VisualBasic

Imports BELREDOR.Plugin
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol
Imports BELREDOR.Packet.protocol.client

Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Text box handed to Users_click when the users list is clicked.
    ''' </summary>
    Dim _ctxt As FlatTextBox


    ''' <summary>The list form this window acts on, read where it acts (Details._listForm: the list shown once the one it was given was closed).</summary>
    Private ReadOnly Property _fMail As BELREDOR.Mail.frmMail
        Get
            ' TryCast yields Nothing instead of throwing when the list form is not a frmMail, so
            ' each caller has to check the result.
            Return TryCast(_listForm, frmMail)
        End Get
    End Property
    Dim _currentUser As UserInfo
    ''' <summary>
    ''' Set to Now by SaveMail just before sending starts.
    ''' </summary>
    Dim _mldate As DateTime
    ''' <summary>
    ''' Entries of the form "userid|U;". GetAllUsersKey and GetUserkeys append to it and neither
    ''' method clears it.
    ''' </summary>
    Dim _mailreadusers As String
    ''' <summary>
    ''' Keyed by server key. Each item is a VB.Collection of user keys, each keyed by itself.
    ''' SendMail rebuilds it and SendMailToUser reads it.
    ''' </summary>
    Dim _mailServersList As VB.Collection
    ''' <summary>
    ''' Semicolon-terminated user IDs of the To recipients. The SendMail overload falls back to its
    ''' own destination list when this is still Nothing.
    ''' </summary>
    Dim _touserkey As String
    ''' <summary>
    ''' Resolves each semicolon-separated recipient entry into users. An entry containing "(" or
    ''' with no exact, case-sensitive name match is handled as a group. Any other entry is looked up
    ''' as a single user by a case-insensitive name match. Whole-token duplicate tests wrap both
    ''' sides in ";": for selectedusers "k1;k12;" and key "k1", ";k1;k12;" contains ";k1;", while a
    ''' key "k" would not match.
    ''' </summary>
    Private Sub GetUserkeys()
        Try

            Dim allusers As List(Of UserInfo) = UserServices.GetUserList()
            Dim selectedusers, names As String
            names = ""
            selectedusers = ""

            Dim selUserInfoArray() As String
            Dim selUserInfos As String
            Dim selctname As String = ""
            Dim selccname As String = ""
            Dim ccgroups As String = ""
            Dim ccnames As String = ""
            Dim mnuitem As ToolStripItem()
            mnuitem = Nothing

            ' The group strings are reset on every call so that repeated saves do not double them,
            ' but _mailreadusers and _touserkey are not reset here.
            _chatgroupusers = ""
            _chatgroup = ""
            _ccchatgroupusers = ""
            _ccchatgroup = ""

            Dim isCC As Boolean

            ' Guarantees a separator so that Split always yields an array. For example, "Ann"
            ' becomes "Ann;", which splits into {"Ann", ""}, and the empty part is skipped below.
            If Not selUserInfos.Contains(";") Then
                selUserInfos &= ";"
            End If

            Dim userInfoList As List(Of UserInfo)
            selUserInfoArray = Split(selUserInfos, ";")
            For kk As Integer = 0 To UBound(selUserInfoArray)
                If Not selUserInfoArray(kk).Equals("") Then
                    Dim tname As String = selUserInfoArray(kk)
                    userInfoList = UserServices.GetUserList.Where(Function(x) x.Name.Equals(selUserInfoArray(kk))).ToList()

                    ' Group branch. The name comes from GetGroup when the entry is already a known
                    ' group, otherwise from ConvertToGroupName.
                    If selUserInfoArray(kk).Contains("(") OrElse userInfoList.Count = 0 Then
                        Dim Gupname As String
                        If UserServices.GetGroup(selUserInfoArray(kk)) Is Nothing Then
                            Gupname = Common.Func.ConvertToGroupName(selUserInfoArray(kk))
                        Else
                            Gupname = selUserInfoArray(kk)
                        End If


                        mnuitem = Nothing

                        Try
                        Catch ex As Exception
                            Common.Func.LogData(ex)
                        End Try

                        ' Marks the group as CC when its name appears in ccgroups but not in
                        ' ccnames. This is a plain substring test, unlike the whole-token test
                        ' used for single names further down.
                        If ccgroups.Contains(Gupname) AndAlso Not ccnames.Contains(Gupname) Then
                            isCC = True
                        Else
                            isCC = False
                        End If

                        ' A menu item's Tag holds "|"-separated values. A user is taken when
                        ' either its UserId or its Groupname is among them.
                        If Not mnuitem Is Nothing AndAlso mnuitem.Count > 0 Then
                            Dim dgs As String = mnuitem.First.Tag

                            If isCC = True Then
                                _ccchatgroup &= Gupname & ";"
                            Else
                                _chatgroup &= Gupname & ";"
                            End If

                            ' For example, a Tag of "12|Sales" selects user 12 plus every user
                            ' whose Groupname is Sales.
                            Dim gs() As String = dgs.ToString().Split("|")

                            For Each info As UserInfo In allusers

                                If Array.IndexOf(gs, info.UserId.ToString) > -1 OrElse Array.IndexOf(gs, info.Groupname) > -1 Then
                                    If Not (";" & selectedusers).Contains(";" & info.Key & ";") Then
                                        _mailreadusers &= info.UserId & "|U;"
                                        names &= info.Name & ";"
                                        selectedusers &= info.Key & ";"
                                        If isCC = True Then
                                            _ccchatgroupusers &= info.Name & ";"
                                            selccname &= ModCommon.UserID(info.Key) & ";"
                                            If Not (";" & selctname).Contains(";" & Gupname & ";") Then
                                                selctname &= Gupname & ";"
                                            End If
                                        Else
                                            _chatgroupusers &= info.Name & ";"
                                            _touserkey &= ModCommon.UserID(info.Key) & ";"
                                        End If
                                    End If
                                End If


                            Next

                            ' Skips the single-user handling at the end of the loop body, because
                            ' the group has already been expanded.
                            Continue For
                        Else 'check for All
                            ' "Online Users" takes every user who is not Offline, apart from the
                            ' current user. In the CC case it records user IDs in selctname rather
                            ' than the group name.
                            If Gupname.Equals("Online Users") Then
                                For Each info In allusers
                                    If info.UserStatus <> UserStatus.Offline AndAlso info.Key.Equals(_currentUser.Key) = False AndAlso (";" & selectedusers).Contains(";" & info.Key & ";") = False Then
                                        _mailreadusers &= info.UserId & "|U;"
                                        names &= info.Name & ";"
                                        selectedusers &= info.Key & ";"
                                        If isCC = True Then
                                            selccname &= ModCommon.UserID(info.Key) & ";"
                                            selctname &= ModCommon.UserID(info.Key) & ";"
                                        Else
                                            _touserkey &= ModCommon.UserID(info.Key) & ";"
                                        End If
                                    End If
                                Next
                                Continue For
                            Else
                                For Each info In allusers
                                    ' Without a menu item, members are those whose Groupname
                                    ' equals the resolved group name, or whose Name equals the raw
                                    ' entry.
                                    If info.Groupname = Gupname OrElse info.Name = tname Then
                                        If info.Key.Equals(_currentUser.Key) = False AndAlso (";" & selectedusers).Contains(";" & info.Key & ";") = False Then
                                            _mailreadusers &= info.UserId & "|U;"
                                            names &= info.Name & ";"
                                            selectedusers &= info.Key & ";"
                                            If isCC = True Then
                                                selccname &= ModCommon.UserID(info.Key) & ";"
                                                If Not (";" & selctname).Contains(";" & Gupname & ";") Then
                                                    selctname &= Gupname & ";"
                                                End If
                                            Else
                                                _touserkey &= ModCommon.UserID(info.Key) & ";"
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            Continue For
                        End If
                    End If

                    ' Whole-token CC test for a single name, so "Ann" does not match a cc list of
                    ' "Anne;".
                    If (";" & ccgroups).Contains(";" & selUserInfoArray(kk) & ";") AndAlso Not (";" & ccnames).Contains(";" & selUserInfoArray(kk) & ";") Then
                        isCC = True
                    Else
                        isCC = False
                    End If

                    Dim key As String
                    ' Skips names already added, compared case-insensitively. With names
                    ' "Ann;Bob;" and entry "bob", ";ann;bob;" contains ";bob;", so nothing is
                    ' added twice.
                    If Not (";" & names.ToLower).Contains(";" & selUserInfoArray(kk).ToLower & ";") Then
                        key = String.Empty

                        Dim uinfo As UserInfo = allusers.FirstOrDefault(Function(x) x.Name.ToLower().Equals(selUserInfoArray(kk).ToLower))
                        If uinfo IsNot Nothing Then
                            If uinfo IsNot Nothing Then key = uinfo.Key
                            ' The sender is not added as a recipient of their own mail.
                            If Not key = _currentUser.Key Then
                                _mailreadusers &= uinfo.UserId & "|U;"
                                names &= selUserInfoArray(kk) & ";"
                                selectedusers &= key & ";"
                                If isCC = True Then
                                    selccname &= ModCommon.UserID(key) & ";"
                                    selctname &= ModCommon.UserID(key) & ";"
                                Else
                                    _touserkey &= ModCommon.UserID(key) & ";"
                                End If
                            End If
                        End If
                    End If
                End If


            Next
            ' _cgname starts from the CC names. Each CC group token is then removed and the CC
            ' group users are appended. For example, selctname "Sales;", _ccchatgroup "Sales;" and
            ' _ccchatgroupusers "Ann;Bob;" give "" and then "Ann;Bob;".
            _cgname = selctname
            If Not _ccchatgroupusers.Equals("") Then
                _ccchatgroup.Split(";").Where(Function(s) Not String.IsNullOrEmpty(s)).ToList.ForEach(Sub(s) _cgname = _cgname.Replace(s & ";", ""))
                ' Adds a separator before appending, but only when text remains and it lacks a
                ' trailing ";".
                If Not Strings.Right(_cgname, 1).Equals(";") AndAlso Not _cgname.Equals("") Then
                    _cgname &= ";"
                End If
                _cgname &= _ccchatgroupusers
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends an "id|U;" entry for every user in the user list, including the current user, to
    ''' _mailreadusers.
    ''' </summary>
    Private Sub GetAllUsersKey()
        Dim allusers As List(Of UserInfo) = UserServices.GetUserList()
        Dim names As String = ""
        Dim allkeys As String = ""
        For Each info In allusers
            names &= info.Name & ";"
            _mailreadusers &= info.UserId & "|U;"
            allkeys &= info.Key & ";"
        Next
    End Sub

    Private Sub tbrPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Prints whatever PrintDocument1 is set up to render.
        PrintDocument1.Print()
    End Sub

    ''' <summary>
    ''' Asks the page script getemojicode to convert the HTML. The input comes back unchanged when
    ''' no document is loaded, when the script returns an empty result, or when the call throws. The
    ''' exception is swallowed without logging.
    ''' </summary>
    Public Function ReplaceEmojiToCode(htm As String) As String Implements IMailForm.ReplaceEmojiToCode
        Dim rhtm As String = htm
        Try
            If webrMail.Document IsNot Nothing Then
                htm = webrMail.Document.InvokeScript("getemojicode", {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = rhtm
                End If
            End If
        Catch ex As Exception

        End Try
        Return htm
    End Function

    ''' <summary>
    ''' Same fallback behaviour as ReplaceEmojiToCode, using the page script getemojiunicode.
    ''' </summary>
    Public Function ReplaceEmojiCodeToUniCode(htm As String) As String Implements IMailForm.ReplaceEmojiCodeToUniCode
        Dim rhtm As String = htm
        Try
            If webrMail.Document IsNot Nothing Then
                htm = webrMail.Document.InvokeScript("getemojiunicode", {htm})
                If String.IsNullOrEmpty(htm) Then
                    htm = rhtm
                End If
            End If
        Catch ex As Exception

        End Try
        Return htm
    End Function

    ''' <summary>
    ''' The send button is disabled before any work starts. The recipient state must be filled
    ''' before SendMail runs, because the SendMail overload reads _touserkey. Any exception is
    ''' logged and its message is shown through UpdateErrorStatus.
    ''' </summary>
    Private Sub SaveMail()
        Try
            If IsValidMail() = False Then Exit Sub
            TaggleEnableSendButton(False)
            GetAllUsersKey()
            GetUserkeys()

            _mldate = Now()

            ' Anything not tagged "M" is treated as an announcement and is listed in the recent
            ' grid under _messageId before it is sent.
            If Not IsMail() Then
                PLUGIN_HOST.AddAnnouncementToRecentGrid(_messageId, False)
            End If

            Dim fMail As frmMail = _fMail

            SendMail()
        Catch ex As Exception
            Common.Func.LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    'Send Server
    Private Sub SavetosendServer(mType As Common.Commands.MESSAGE_TYPE, serverKey As String, toUsers As String)
    End Sub

    ''' <summary>
    ''' Builds one outgoing packet for a single server. mt holds the numeric message type, dest
    ''' holds the user IDs on that server, and tou is added for mail only. The exception is rethrown
    ''' after logging, so the caller's handler stops the loop and reports the error.
    ''' </summary>
    Private Sub SendMail(mType As Common.Commands.MESSAGE_TYPE, serverKey As String, toUsers As String)
        Try
            SavetosendServer(mType, serverKey, toUsers)
            Dim msg As Message = GetXmppMessage()
            msg.SetAttribute("mt", CInt(mType))
            msg.SetAttribute("dest", toUsers)
            If _touserkey Is Nothing Then _touserkey = toUsers
            If IsMail() Then
                msg.SetAttribute("tou", _touserkey)
            End If

            ' The packet is addressed to the server key, not to individual users. The server fans
            ' it out to the IDs in dest.
            msg.To = New Packet.Jid(serverKey)
            UserServices.SendMessage(msg)

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds a "font|size|color|styles" string. tformat is still empty where fstyleI is set, so
    ''' that value is just "I". The result here is "Segoe UI|14|black|BIU". If the function throws,
    ''' it falls off the end and returns Nothing.
    ''' </summary>
    Private Function GetTextFormat() As String
        Dim tformat As String = String.Empty
        Dim fname As String = "Segoe UI|"
        Dim fsize As String = "14|"
        Dim fstyleB As String = String.Empty
        Dim fstyleU As String = String.Empty
        Dim fstyleI As String = String.Empty
        Dim fcolor As String = "black|"
        Try
            fstyleB = "B"
            fstyleI = tformat & "I"
            fstyleU = "U"
            tformat = fname & fsize & fcolor & fstyleB & fstyleI & fstyleU
            ' A format equal to the plain default is sent as an empty string.
            If tformat.Equals("Segoe UI|14|black|") Then tformat = String.Empty
            If Not String.IsNullOrEmpty(tformat) AndAlso tformat.EndsWith("|") Then tformat = Mid(tformat, 1, tformat.Length - 1)
            ' For right-to-left input the string is rebuilt from its parts with "R" appended,
            ' giving "Segoe UI|14|black|BIUR". This also restores a format that was emptied above.
            If IsRTL() Then
                tformat = fname & fsize & fcolor & fstyleB & fstyleI & fstyleU & "R"
            End If
            Return tformat
            Return tformat
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
    Public Function IsRTL() As Boolean
        ' Follows the current keyboard input language, not the UI culture.
        Return InputLanguage.CurrentInputLanguage.Culture.TextInfo.IsRightToLeft
    End Function
    Private Function GetSendingFiles() As String

        Dim xml As New StringBuilder
        Return xml.ToString()
    End Function

    Private Function GetXmppMessage() As Message
        Return Nothing
    End Function
    ''' <summary>
    ''' Sends a MAIL_READ_INFO command for one mail from the current user. rsid and dname are
    ''' included only when remoteServerID is greater than zero. The recipient is left unset when
    ''' uKey is empty. Failures are logged and not rethrown.
    ''' </summary>
    Private Sub SendMailRead(uKey As String, mailfile As String, tname As String, Optional remoteServerID As Int64 = 0, Optional fromName As String = "")
        Try
            Dim omsg As New Message
            omsg.Type = MessageType.normal
            omsg.SetAttribute("cmd", Common.Commands.CMDS.MAIL_READ_INFO)
            omsg.SetAttribute("msgid", mailfile)
            omsg.SetAttribute("tname", tname)
            omsg.SetAttribute("pluginid", ModCommon.PLUGIN_ID)
            If remoteServerID > 0 Then
                omsg.SetAttribute("rsid", remoteServerID)
                omsg.SetAttribute("dname", fromName)
            End If

            omsg.From = _currentUser.JKey

            If Not String.IsNullOrEmpty(uKey) Then
                omsg.To = New Jid(uKey)
            End If

            UserServices.SendMessage(omsg)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Groups recipient keys by server key. For example, keys A and B with server S1 and key C with
    ''' an empty server key give {S1: {A, B}, current server: {C}}. The current user is never added.
    ''' </summary>
    Private Sub SendMail()
        Dim xmlsends As New StringBuilder
        Dim xmlread As New StringBuilder
        Dim _uStatus As String
        Dim UStatus As UserStatus
        Dim tKey As String
        Dim allcount As Short


        Dim currentKey As String = ModCommon.ServerKey(_currentUser.Key)
        Dim currentUserKey As String = _currentUser.Key
        Dim vCollection As VB.Collection
        Dim toUserKey As String

        Dim userkeys() As String
        Try

            _mailServersList = New VB.Collection
            For Each userkey In userkeys
                toUserKey = userkey
                If Not String.IsNullOrEmpty(toUserKey) AndAlso toUserKey <> currentUserKey Then
                    tKey = ModCommon.ServerKey(toUserKey)
                    If String.IsNullOrEmpty(tKey.Trim()) Then
                        tKey = currentKey
                    End If

                    ' VB.Collection throws on a duplicate key, so each add is guarded by Contains
                    ' on both levels.
                    If _mailServersList.Contains(tKey) = False Then
                        vCollection = New VB.Collection
                        vCollection.Add(toUserKey, toUserKey, , )
                        _mailServersList.Add(vCollection, tKey, , )
                    Else
                        If _mailServersList(tKey).Contains(toUserKey) = False Then
                            _mailServersList(tKey).Add(toUserKey, toUserKey)
                        End If
                    End If
                End If
            Next

            Dim alluserinfos As List(Of UserInfo) = UserServices.GetUserList()

            ' Builds "key|F;" for Offline or Inactive users and "key|O;" for everyone else, plus a
            ' plain key list.
            For Each vCollection In _mailServersList
                If vCollection.Count > 0 Then
                    For Each toUserKey In vCollection
                        If Not String.IsNullOrEmpty(toUserKey) AndAlso Not toUserKey.Equals(_currentUser.Key) Then
                            UStatus = alluserinfos.Where(Function(x) x.Key = toUserKey).FirstOrDefault().UserStatus
                            If UStatus = UserStatus.Offline OrElse UStatus = UserStatus.Inactive Then
                                _uStatus = "F"
                            Else
                                _uStatus = "O"
                            End If
                            xmlsends.AppendFormat("{0}|{1};", toUserKey, _uStatus)
                            xmlread.AppendFormat("{0};", toUserKey)
                        End If
                    Next
                End If
            Next

            ' Strips the trailing ";" from both lists. An empty list skips the server-connection
            ' branch entirely.
            If xmlsends.Length > 0 Then
                xmlsends.Remove(xmlsends.Length - 1, 1)
                xmlread.Remove(xmlread.Length - 1, 1)
                'Group file server
                ModCommon.CreateGroupFileKey()
                If _host.GetServerDisconnect() Then
                    SendMailToUser()
                    Exit Sub
                Else
                    allcount += 1
                    Dim ft As New BELREDOR.File.FileTransfer()
                End If
            End If
            ' Queues the per-server groups, files, message and _messageId under the current user,
            ' and then sends.
            ToDoTask.Add(_currentUser.Key, _mailServersList, _files, GetXmppMessage(), _messageId)
            SendMailToUser()
        Catch ex As Exception
            Common.Func.LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub
    Private Function IsMail() As Boolean
        ' "M" in Tag marks a mail; any other tag is an announcement.
        If Me.Tag.Equals("M") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends one message per server group. The server key comes from the group's first member (VB
    ''' collections are 1-based). The group's user IDs are joined with ";", and the sender and empty
    ''' keys are left out. An empty server key means the sender's own server. The message type is
    ''' MAIL_MESSAGE_TO_USER when the group is on that server and SERVER_TO_SERVER otherwise.
    ''' CloseMe runs only after every group has sent, because an exception jumps to the handler
    ''' instead.
    ''' </summary>
    Private Sub SendMailToUser()
        Try
            Dim xmlsends As StringBuilder
            Dim toServerKey As String
            Dim cUserKey As String = ModCommon.ServerKey(_currentUser.Key)
            xmlsends = New StringBuilder
            Dim vdata As Object

            xmlsends = New StringBuilder

            For Each vdata In _mailServersList
                xmlsends = New StringBuilder
                If vdata.Count > 0 Then
                    toServerKey = ModCommon.ServerKey(vdata(1).ToString())
                    For Each mail As Object In vdata
                        If Not String.IsNullOrEmpty(mail) AndAlso Not mail.Equals(_currentUser.Key) Then
                            xmlsends.AppendFormat("{0};", ModCommon.UserID(mail.ToString))
                        End If
                    Next
                    If xmlsends.Length > 0 Then
                        xmlsends.Remove(xmlsends.Length - 1, 1)
                        If String.IsNullOrEmpty(toServerKey.Trim()) Then
                            toServerKey = cUserKey
                        End If
                        If toServerKey = cUserKey Then
                            SendMail(Common.Commands.MESSAGE_TYPE.MAIL_MESSAGE_TO_USER, cUserKey, xmlsends.ToString())
                        Else
                            SendMail(Common.Commands.MESSAGE_TYPE.MAIL_MESSAGE_SERVER_TO_SERVER, toServerKey, xmlsends.ToString())
                        End If

                    End If
                End If
            Next
            CloseMe()
        Catch ex As Exception
            Common.Func.LogData(ex)
            UpdateErrorStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes &lt;node&gt;value&lt;/node&gt;. XmlTextWriter.WriteString escapes the value.
    ''' </summary>
    Private Sub createNode(ByVal node As String, ByVal value As String, _
       ByVal writer As XmlTextWriter)
        writer.WriteStartElement(node)
        writer.WriteString(value)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Removes "/", ":", "-" and spaces, so "ab/cd-ef gh:ij" becomes "abcdefghij". A Nothing input
    ''' throws, which is logged, and the function returns Nothing.
    ''' </summary>
    Private Function MailCreatedDate(mdate As String) As String
        Try
            mdate = mdate.Replace("/", "")
            mdate = mdate.Replace(":", "")
            mdate = mdate.Replace("-", "")
            mdate = mdate.Replace(" ", "")
            Return mdate
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Toggles between "H" and "L". Any value other than "H", including an empty one, becomes "H".
    ''' </summary>
    Private Sub ChangePriority()
        If _mpriority = "H" Then
            _mpriority = "L"
        Else
            _mpriority = "H"
        End If
    End Sub

    ''' <summary>
    ''' Appends ";" to the entered text when it lacks one, then clears the given box's inner TBox
    ''' and focuses it for the next entry.
    ''' </summary>
    Private Sub tKeyDown(ByVal txt As FlatTextBox)
        Dim tbox As TextBox
        Try
            If Not Strings.Right(tbox.Text, 1).Equals(";") Then tbox.Text &= ";"
            txt.TBox.Clear()
            txt.Focus()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub lstUsers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Users_click(_ctxt)
    End Sub

    Private Sub UnCheckDepartmentMenu(menu As String)

    End Sub

    Private Sub UnCheckAllDepartments()
        Try

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Walks the To or CC panel from the end and removes only the first MailUsers chip whose uname
    ''' matches. Its entry moves from _removeEmails back to _Emails, but RemoveAll drops every entry
    ''' with that name. Names containing "(" are departments. Afterwards the first FlatTextBox goes
    ''' back to 100x24, and pnlTop is resized when the panel shows no vertical scroll bar.
    ''' SuspendLayout and ResumeLayout batch these changes into a single layout pass.
    ''' </summary>
    Private Sub OnUserRemoved(username As String, cc As Boolean)
        Try
            Dim pContent As FlowLayoutPanel
            If cc = True Then
                pContent = FLPanelCCUsers
            Else
                pContent = FLPanelUsers
            End If
            Dim muser As MailUsers
            Dim hvisible As Integer
            pContent.SuspendLayout()
            For i = pContent.Controls.Count - 1 To 0 Step -1
                If TypeOf pContent.Controls(i) Is MailUsers Then
                    muser = pContent.Controls(i)
                    If muser.uname.Equals(username) Then
                        Dim muserInfo = _removeEmails.Find(Function(x) x.Name.Equals(username))
                        If muserInfo IsNot Nothing Then
                            _Emails.Add(muserInfo)
                        End If
                        _removeEmails.RemoveAll(Function(x) x.Name.Equals(username))
                        Mailusers.Remove(username)
                        pContent.Controls.Remove(muser)
                        Exit For
                    End If
                End If
            Next
            If username.Contains("(") Then
                UnCheckDepartmentMenu(username)
            End If
            For Each ctrl As Control In pContent.Controls
                If TypeOf ctrl Is FlatTextBox Then
                    ctrl.Size = New Size(100, 24)
                    Exit For
                End If
            Next
            hvisible = 0
            For Each ctrl As Control In pContent.Controls
                hvisible += ctrl.Size.Width
            Next
            If Not IsVScrollVisible(pContent.Handle) Then pnlTop.Height = GetComposeHeight(False)
            If Not IsVScrollVisible(pContent.Handle) Then pnlTop.Height = GetComposeHeight(False)
            pContent.ResumeLayout()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
End Class
