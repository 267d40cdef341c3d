Imports OM.Packet.protocol
Imports OM.Packet.protocol.XElement
Imports OM.Packet
Imports BELREDOR.User
Imports OM.Packet.protocol.client
Imports BELREDOR.Plugin
Imports BELREDOR.File
Imports BELREDOR.File.Util
Imports System.Xml
Imports BELREDOR.Common.Func
Imports BELREDOR.Common.Modcommon
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
''' <summary>
''' Each IModule hook the host calls is implemented here, and several of them are left empty.
''' </summary>
Public Class MailModule
    Implements IModule

    Private _frm As frmAlert
    Protected Property _listForm As BELREDOR.Plugin.List

    Public Sub Close() Implements IModule.Close
        ToDoTask.Dispose()
    End Sub

    Public Sub Init(pluginHost As IPluginHost, pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements IModule.Init
        PLUGIN_HOST = pluginHost
        PLUGIN_ID = pluginID
        ToDoTask.Init()
        SetWindows10()
    End Sub


    ''' <summary>
    ''' Derives every storage path from appDataPath. When local log and file storage is disabled,
    ''' the inbox and sent paths are then moved under tempAppdataPath. Any exception is logged, and
    ''' the assignments after the failing line are skipped, so a failing CreateDir leaves OM_DB_PATH
    ''' and the later globals unset.
    ''' </summary>
    Public Sub Init(appDataPath As String, omDBPath As String, omLogDBPath As String, emojipath As String, savechatlog As Boolean, savelogclient As Boolean, tempAppdataPath As String, isEnableLogAndFileStorage As Boolean) Implements IModule.Init
        Try
            MAIL_INBOX_PATH = Path.Combine(appDataPath, "MailInbox")
            MAIL_SENT_PATH = Path.Combine(appDataPath, "MailSent")
            EMOJIIMGPATH = emojipath
            ' The folders are created before the storage flag is checked, so the appDataPath
            ' folders exist even when the branch below redirects the paths. The redirected temp
            ' folders are not created here.
            Common.Func.CreateDir(MAIL_INBOX_PATH)
            Common.Func.CreateDir(MAIL_SENT_PATH)

            OM_DB_PATH = omDBPath
            OM_LOG_DB_PATH = omLogDBPath
            OM_APP_PATH = appDataPath
            OM_TEMP_PATH = Path.Combine(appDataPath, "Temp")
            ServerManager.EmojiMenuFolders.TEMP_PATH = OM_TEMP_PATH
            CHATLOG_SAVE = savechatlog
            ' Plain concatenation with a leading backslash places the recent-emoji file directly
            ' inside the Temp folder.
            RECENTEMOJIPATH = OM_TEMP_PATH + "\emoji-recent3.txt"
            ' DBHelper.Init runs only after OM_DB_PATH and OM_LOG_DB_PATH hold this call's values.
            DBHelper.Init()
            TEMP_APPDATA_PATH = tempAppdataPath
            ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL = isEnableLogAndFileStorage
            ' Redirection happens last, so only MAIL_INBOX_PATH and MAIL_SENT_PATH change. The
            ' database and temp paths stay under appDataPath.
            If (Not ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL) Then
                MAIL_INBOX_PATH = Path.Combine(TEMP_APPDATA_PATH, "MailInbox")
                MAIL_SENT_PATH = Path.Combine(TEMP_APPDATA_PATH, "MailSent")
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sets IS_WINDOWS_10 only when the registry ProductName starts with "Windows 10". A missing
    ''' key or value raises an exception that is swallowed, which leaves the flag unchanged.
    ''' </summary>
    Private Function SetWindows10() As Boolean
        Dim Result As Boolean
        Try
            Using CurrentVersionKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                Dim _sProductName As String = CurrentVersionKey.GetValue("ProductName")
                IS_WINDOWS_10 = _sProductName.StartsWith("Windows 10")
            End Using

        Catch ex As Exception

        End Try
        Return Result
    End Function


    ''' <summary>
    ''' The type is compared exactly with Is, so packets of a subclass of Message or IQ match
    ''' neither branch. Every other packet type is ignored.
    ''' </summary>
    Public Sub OnReceived(e As Packet.protocol.Element) Implements IModule.OnReceived
        Try
            Dim packetType As Type = e.GetType()

            If packetType Is GetType(Packet.protocol.client.Message) Then
                ProcessMessage(TryCast(e, Packet.protocol.client.Message))

            ElseIf packetType Is GetType(Packet.protocol.client.IQ) Then
                ProcessIQ(TryCast(e, Packet.protocol.client.IQ))
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The cmd attribute goes through Convert.ToInt32. A missing attribute converts to 0 and
    ''' matches no case, while non-numeric text throws, and the catch below logs it.
    ''' </summary>
    Private Sub ProcessMessage(msg As Packet.protocol.client.Message)
        Dim cu As UserInfo
        Dim cmd As Integer
        Dim fromuser As Long
        Try
            cu = UserServices.GetCurrentUser()
            cmd = Convert.ToInt32(msg.GetAttribute("cmd"))
            Select Case cmd
                Case 8 ' Announcements/Mail
                    ' "R" means received and "S" means sent by the current user. When From is
                    ' missing, fromuser stays 0, so the message counts as received unless the
                    ' current user's ID is 0.
                    Dim ftratio = "R"
                    If msg.From IsNot Nothing Then
                        fromuser = UserID(msg.From.ToString())
                    End If

                    If cu.UserId = fromuser Then
                        ftratio = "S"
                    End If
                    If msg.HasAttribute("nversion") Then
                        If Not IsLatestVersion(New Version(msg.GetAttribute("nversion")), My.Application.Info.Version) Then
                            Return
                        End If
                    End If
                    Dim filename = msg.GetAttribute("files")

                    If ftratio = "R" AndAlso msg.HasAttribute("files") AndAlso filename IsNot Nothing Then
                        ToDoTask.Add(filename, msg)
                    Else
                        ProcessReceivedMail(msg)
                    End If

                Case 48 ' Mail read
                    ' The read mark is stored in the log database under tname and msgid, for the
                    ' user in the bare sender JID.
                    Dim msgid = msg.GetAttribute("msgid")
                    Dim sentto = msg.GetAttribute("tname")
                    Dim sendByUser = UserServices.GetUser(UserID(msg.From.ToString()))
                    Dim sendBy = If(sendByUser IsNot Nothing, sendByUser.Name, Nothing)

                    DBHelper.OMLOGDB.UpdateReadUserMail(sentto, msgid, UserID(msg.From.Bare))

                Case 67 ' Mail deleted
                    Dim formId As Object
                    ' The mail form key is rebuilt the way the form was named. The local time is
                    ' formatted as M/d/yyyy h:m:s tt, and MailCreatedDate strips its separators,
                    ' so the key is "M_MAIL", then digits and AM or PM, then ".oml".
                    If msg.GetAttribute("mail") = "M" Then
                        Dim mdate As Date = UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                        Dim mailForm = "M_MAIL" & MailCreatedDate(Format(mdate, "M/d/yyyy h:m:s tt").ToString()) & ".oml"
                        formId = PLUGIN_HOST.MailCollection(mailForm)
                    Else
                        formId = GetAnnouncementForm("A" & msg.Id)
                    End If

                    ' formId is an Object, so RemoveDownloadFile binds late. A form lacking that
                    ' member throws, and the catch logs it.
                    If Not formId Is Nothing Then
                        formId.RemoveDownloadFile(msg.GetAttribute("filename"))
                    End If
            End Select
        Catch ex As Exception
            Common.Func.LogData("MailModule-ProcessData", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a ";"-separated list of user IDs into a ";"-separated list of names. Empty entries,
    ''' non-numeric entries (CLng throws inside the inner Try) and unknown users are skipped. For
    ''' example, "12;;x;34" gives "name12;name34". Input with no usable IDs returns an empty string,
    ''' and an outer failure returns Nothing.
    ''' </summary>
    Private Shared Function GetDisplayNames(userIDs As String) As String
        Dim result As String
        Try
            Dim listUserIDs = userIDs.Split(";")
            Dim uID As String
            Dim users = New StringBuilder()
            Dim foundUser As UserInfo
            For Each uID In listUserIDs
                Try
                    If String.IsNullOrEmpty(uID) Then Continue For
                    foundUser = UserServices.GetUser(CLng(uID))
                    If foundUser Is Nothing Then
                        Continue For
                    End If
                    users.AppendFormat("{0};", foundUser.Name)
                Catch ex As Exception
                    Continue For
                End Try
            Next
            If users.Length > 0 Then users.Remove(users.Length - 1, 1)
            result = users.ToString()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Handles both kinds of message. An absent or empty mail attribute takes the mail branch,
    ''' because VB compares Nothing as equal to "". Any other value takes the announcement branch.
    ''' dest is "R" unless the sender is the current user, and this chooses inbox versus sent
    ''' handling, alerts and windows.
    ''' </summary>
    Public Shared Sub ProcessReceivedMail(msg As Packet.protocol.client.Message)
        Dim cu = UserServices.GetCurrentUser()
        Dim from As String

        Dim dest As String
        Dim frJID As Jid
        Dim from_user As String


        Dim tooblock As StringBuilder
        Dim ccblock As StringBuilder
        Dim tokeyblock As StringBuilder

        Dim mfiles As String

        Dim mdate As String
        Dim tou As String
        Dim toname As String
        Dim ccname As String
        Dim mtitle As String
        Dim pry As String
        Dim cc As String

        Dim msgID, _msgBody, _ft As String

        Dim tsl As String

        Dim isGroupMail As Boolean = False
        Dim ismail As String
        Dim fromUserId As Int32
        Try
            _ft = Nothing
            Dim dt As Date
            dest = "R"
            frJID = Nothing
            tooblock = New StringBuilder()
            ccblock = New StringBuilder()
            tokeyblock = New StringBuilder()

            cc = String.Empty
            tou = String.Empty
            mfiles = String.Empty
            mdate = String.Empty
            tsl = String.Empty
            mtitle = String.Empty

            ' from starts as the current user's name. It is then overwritten by group members, by
            ' tou recipients, by sent recipients or by toname, depending on the branch.
            from = cu.Name
            _ft = msg.GetAttribute("ft")

            Dim reSubjectId As Long
            'rsid means reSubjectId
            If msg.HasAttribute("rsid") Then
                ' TryParse leaves reSubjectId at 0 when rsid is not a number.
                Long.TryParse(msg.GetAttribute("rsid"), reSubjectId)
            End If
            ' The sender name comes from the user directory when From is present. A From without a
            ' user part is replaced by that user's JKey. Without From, the dname attribute
            ' supplies the name, and from_user stays Nothing when neither exists.
            If msg.From IsNot Nothing Then
                frJID = msg.From
                fromUserId = UserID(frJID.ToString())
                Dim fromuser = UserServices.GetUser(fromUserId)
                If fromuser IsNot Nothing Then
                    from_user = fromuser.Name
                    If msg.From.User Is Nothing Then
                        frJID = fromuser.JKey
                    End If
                End If

            ElseIf msg.HasAttribute("dname") Then
                from_user = msg.GetAttribute("dname")
            End If

            If cu.UserId = fromUserId Then
                dest = "S"
            End If
            ' cmd2 = 11 marks group mail. The members named in the local part of To become from,
            ' and later steps skip every alert and the announcement window.
            If msg.HasAttribute("cmd2") AndAlso Convert.ToInt32(msg.GetAttribute("cmd2")) = 11 Then
                isGroupMail = True
                from = GetDisplayNames(msg.To.ToString().Split("@")(0))
            End If
            Dim destlog = msg.GetAttribute("dest")

            mfiles = msg.GetAttribute("files")
            ismail = msg.GetAttribute("mail")
            msgID = msg.GetAttribute("messageid")
            ' The messageid attribute is preferred, and the packet Id is the fallback. This ID is
            ' the key for the grid duplicate checks and the log.
            If String.IsNullOrEmpty(msgID) Then msgID = msg.Id
            If mfiles Is Nothing Then mfiles = ""
            _msgBody = msg.Body

            If ismail = "" Then ' Mail
                ' The dt attribute wins over mdate. Both are read as UTC and shown in local time.
                If msg.HasAttribute("dt") Then
                    dt = UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                Else
                    dt = UTCFormatDate(msg.GetAttribute("mdate")).ToLocalTime()
                End If
                tou = msg.GetAttribute("tou")
                ' When tou is present, from becomes the recipients' names.
                If Not String.IsNullOrEmpty(tou) Then
                    from = GetDisplayNames(tou)
                End If

                MailCreatedDate(Format(dt, "M/d/yyyy h:m:s tt").ToString())
                mtitle = msg.GetAttribute("sub")
                pry = msg.GetAttribute("pry")
                cc = msg.GetAttribute("cc")

                If msg.HasAttribute("ccname") Then
                    ccname = msg.GetAttribute("ccname")
                End If
                If msg.HasAttribute("toname") Then
                    toname = msg.GetAttribute("toname")
                End If
                If Not String.IsNullOrEmpty(mfiles) Then
                    ' Attached file names are rewritten per msgID before they reach the grid or
                    ' the log.
                    mfiles = MailActions.ConvertToReceivedFilesName(msgID, mfiles)
                End If

                ' When the host's list form is not a frmMail, the grid updates are skipped, but
                ' the log and the alerts below still run.
                Dim frm = TryCast(PLUGIN_HOST.GetListForm(), frmMail)
                If dest = "R" Then
                    If frm IsNot Nothing Then
                        ' In popup mode the grid does not notify, because the mail opens in its
                        ' own window further down.
                        Dim notifyNewMail = True
                        If ISMAILPOPUP Then
                            notifyNewMail = False
                        End If

                        If Not frm.CheckMailExists(msgID) Then
                            ' The preview strips tags with the non-greedy pattern and keeps the
                            ' first 60 characters. For example, "<b>Hi</b> there" becomes "Hi
                            ' there".
                            frm.AddMailInboxInGrid(msgID, ToFullDate(dt), from_user, fromUserId.ToString(), mtitle, mfiles, pry, Mid(RegularExpressions.Regex.Replace(_msgBody, "<.*?>", ""), 1, 60), notifyNewMail, True, True)
                        End If

                    End If
                Else
                    Dim us As UserInfo

                    Dim touser = tou

                    ' Sent mail without tou takes its recipients from the local part of To. For
                    ' example, "12;34@host" gives "12;34".
                    If String.IsNullOrEmpty(tou) Then
                        touser = Split(msg.To.ToString(), "@")(0)
                    End If

                    Dim contacts As String() = Split(touser, ";")


                    'use for the display on message detail
                    Dim sendCC As String() = Split(cc, ";")

                    ' Val turns a non-numeric entry into 0. Each resolved user adds a name to
                    ' tooblock, unless that user is listed in cc, plus "id|U;" to tokeyblock,
                    ' which is the same form MailReadFile flips to "|R;", and the user's key to
                    ' ccblock.
                    For Each contact As String In contacts
                        us = UserServices.GetUser(Val(contact))

                        If us IsNot Nothing Then
                            If Not sendCC.Contains(CStr(us.UserId)) Then tooblock.AppendFormat("{0};", us.Name)

                            tokeyblock.AppendFormat("{0}|U;", CStr(us.UserId))

                            ccblock.AppendFormat("{0};", us.Key)


                        End If

                    Next
                    ' Each non-empty block ends with a ";" separator, and these checks drop that
                    ' last separator.
                    If tooblock.Length > 1 Then
                        tooblock.Remove(tooblock.Length - 1, 1)
                    End If

                    If tokeyblock.Length > 1 Then
                        tokeyblock.Remove(tokeyblock.Length - 1, 1)
                    End If

                    If ccblock.Length > 1 Then
                        ccblock.Remove(ccblock.Length - 1, 1)
                    End If
                    from = tooblock.ToString()
                    If frm IsNot Nothing Then
                        If Not frm.CheckMailExists(msgID) Then
                            frm.AddMailSendGrid(msgID, ToFullDate(dt), from, mtitle, mfiles, pry, _msgBody, False, False, False, True)
                        End If

                    End If

                End If


                Dim isNotify = True
                If ISMAILPOPUP Then
                    isNotify = False
                End If

                ' The toname and ccname attributes, when sent, override the computed names in the
                ' log.
                If Not String.IsNullOrEmpty(toname) Then from = toname
                If Not String.IsNullOrEmpty(ccname) Then cc = ccname

                ' tokeyblock stays empty for received mail, so only sent mail logs recipient keys.
                DBHelper.SaveMailLog(dt, 0, dest, from, from_user, msgID, _msgBody, mfiles, "", mtitle, cc, "", _ft, tokeyblock.ToString(), isNotify, reSubjectId)
                ' Non-group mail with mail enabled raises an alert. Outside popup mode, the alert
                ' icon and tray icon are set. In popup mode, only received mail opens a detail
                ' window. ShowNewMailAlert runs in both modes and for both directions.
                If Not isGroupMail Then
                    If PLUGIN_HOST.IsMailEnabled() Then
                        If Not ISMAILPOPUP Then
                            PLUGIN_HOST.SetAlertIcon("Mail", True, False, False, False)
                            PLUGIN_HOST.SetSystemTrayIcon(My.Resources.om_mail)
                        ElseIf dest = "R" Then
                            ' Popup New Mail Window: the mail, saved as read, opens in its window.
                            PLUGIN_HOST.ShowDetailForm(New frmMailDisplay(msgID, DBHelper.GetTableName(dt), False, False), False)
                        End If
                        PLUGIN_HOST.ShowNewMailAlert(msgID)
                    End If
                End If


            Else ' Announcements
                Dim notifyTitle As String
                Dim isLatestAnnouncement As Boolean = False
                Dim dt1 As Date
                ' dt1 and dt fall back to the current local time when there is no dt attribute,
                ' and dt1 is the time saved to the log.
                If msg.HasAttribute("dt") Then
                    dt1 = UTCFormatDate(msg.GetAttribute("dt")).ToLocalTime()
                    dt = dt1
                Else
                    dt1 = Now
                    dt = dt1
                End If
                tsl = msg.GetAttribute("close")
                ' The mere presence of notify marks the announcement. Its title is shown bold
                ' above the body, and it is not saved unless otr says otherwise.
                Dim isNotify As Boolean = msg.HasAttribute("notify")
                Dim color As String = String.Empty
                notifyTitle = String.Empty
                Dim isSaveDb = True
                ' The log keeps the body without the title markup, which is added only for the
                ' window.
                Dim originalBody = _msgBody
                If (isNotify) Then
                    color = msg.GetAttribute("color")
                    If (msg.HasAttribute(ApiConstants.APITITLE)) Then
                        notifyTitle = msg.GetAttribute(ApiConstants.APITITLE)
                        If Not String.IsNullOrEmpty(notifyTitle) Then
                            _msgBody = String.Format("<span style='font-weight:600'>{0}</span> <br /><br />{1}", notifyTitle, _msgBody)
                        End If
                    End If
                    isSaveDb = False
                End If
                ' otr overrides notify, and the announcement is saved only when otr is "0". For
                ' example, notify with otr "0" is saved, and no notify with otr "1" is not.
                If msg.HasAttribute("otr") Then
                    isSaveDb = (msg.GetAttribute("otr").Equals("0"))
                End If

                Dim destUsers = msg.GetAttribute("dest")
                ' For a sent announcement, from becomes the names of the users in the dest
                ' attribute.
                If String.Equals(dest, "S") AndAlso Not String.IsNullOrEmpty(destUsers) Then
                    from = GetDisplayNames(destUsers)
                End If
                If Not isGroupMail Then
                    If String.Equals(dest, "R") Then
                        ' Renamed files are swapped into the list. For example, "a.txt;b.txt",
                        ' where b.txt was stored as b(1).txt, becomes "a.txt;b(1).txt". Unchanged
                        ' and unlisted entries are left alone.
                        If Not String.IsNullOrEmpty(mfiles) Then
                            Dim availableFiles = mfiles.Split(";")
                            Dim msgFiles = BELREDOR.File.ModCommon.GetMessageFiles(msgID)
                            If msgFiles IsNot Nothing Then
                                For Each mf As MessageFileInfo In msgFiles
                                    If mf.OldFilename = mf.NewFilename Then Continue For
                                    Dim index As Int16 = Array.IndexOf(availableFiles, mf.OldFilename)
                                    If index > -1 Then availableFiles(index) = mf.NewFilename
                                Next
                                mfiles = String.Join(";", availableFiles)
                            End If
                        End If
                        Dim announceFrm = New frmMailDisplay(msgID, from_user, frJID, dt, mfiles, _msgBody, tsl, isNotify, color, _ft, reSubjectId)
                        ' Setting TopMost during the show and clearing it afterwards brings the
                        ' window to the front once, without keeping it above other windows.
                        announceFrm.TopMost = True
                        PLUGIN_HOST.ShowDetailForm(announceFrm, False, False)
                        announceFrm.TopMost = False
                        PLUGIN_HOST.FlashWindowHandle()
                    End If
                End If
                If isSaveDb Then
                    DBHelper.SaveAnnouncementLog(dt1, 0, dest, from, from_user, msgID, originalBody, mfiles, "", "", isNotify, color, notifyTitle, _ft, reSubjectId, isLatestAnnouncement)
                End If

                ' The recent grid receives every received announcement, including ones that were
                ' not saved to the database.
                If dest = "R" Then
                    PLUGIN_HOST.AddAnnouncementToRecentGrid(msgID, isLatestAnnouncement)
                End If


            End If



        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles IQs that carry both downloadfile and messageid. Mail forms are found by scanning
    ''' MailCollection for a matching MessgaeID, and announcement forms by "A" plus the ID. A
    ''' FileWorker is created only when a form is found and the hash keys an entry in FileForms. A
    ''' found form of another type makes CType throw, and the catch logs it.
    ''' </summary>
    Private Sub ProcessIQ(iq As Packet.protocol.client.IQ)
        Dim mailid As String
        Dim formID As Object
        Dim filekey As String
        Dim fw As FileTransfer
        Try
            If iq.HasAttribute("downloadfile") AndAlso iq.HasAttribute("messageid") Then
                mailid = iq.GetAttribute("messageid")

                If Not String.IsNullOrEmpty(mailid) Then

                    formID = Nothing
                    filekey = iq.GetAttribute("hash")


                    If iq.GetAttribute("mail") = "M" Then ' Mail
                        Dim searchForm As Boolean

                        For Each mkey As String In PLUGIN_HOST.MailCollection().Keys
                            formID = PLUGIN_HOST.MailCollection(mkey)
                            If formID IsNot Nothing Then
                                If formID.MessgaeID = mailid Then
                                    searchForm = True
                                    Exit For
                                End If
                            End If
                        Next
                        ' Without this reset, formID would keep the last entry the loop visited,
                        ' even though none of the entries matched.
                        If Not searchForm Then
                            formID = Nothing
                        End If
                    Else
                        formID = GetAnnouncementForm("A" & mailid)
                    End If

                    If Not formID Is Nothing AndAlso Not String.IsNullOrEmpty(filekey) AndAlso FileForms.ContainsKey(filekey) Then
                        fw = CType(FileForms(filekey), FileTransfer)
                        Dim worker As New FileWorker(CType(formID, frmMailDisplay), fw)
                    End If
                End If

            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes value as the text of a single &lt;node&gt; element, which WriteString escapes.
    ''' </summary>
    Private Shared Sub createNode(node As String, value As String, writer As XmlTextWriter)
        'Starting the node 
        writer.WriteStartElement(node)
        'Assigning the value
        writer.WriteString(value)
        ' Ending the node 
        writer.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Removes "/", ":" and spaces from a formatted date, leaving digits followed by AM or PM. This
    ''' result names mail forms in ProcessMessage. Nothing as input throws, which is swallowed, and
    ''' the function returns Nothing.
    ''' </summary>
    Private Shared Function MailCreatedDate(mdate As String) As String
        Dim result As String
        Try
            mdate = mdate.Replace("/", "")
            mdate = mdate.Replace(":", "")
            'like 1/11/2012 9:47:36 PM
            mdate = mdate.Replace(" ", "")
            result = mdate
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Marks sender as having read the mail by changing "sender|U;" to "sender|R;" in READUSERS,
    ''' then saves the file in place. For example, "12|U;34|U;" with sender 12 becomes "12|R;34|U;".
    ''' The resolver is set to Nothing so that external references in the file are not fetched. A
    ''' missing node or file leaves the file unchanged, and the error is swallowed.
    ''' </summary>
    Private Sub MailReadFile(mfile As String, sender As String, key As String)
        Dim readmail As String = ""
        Try
            Dim doc As XmlDocument = New XmlDocument()
            doc.XmlResolver = Nothing
            doc.Load(mfile)

            Dim nodelist As XmlNode = doc.SelectSingleNode("//MAILXML/MAILSEND/READUSERS")
            readmail = nodelist.InnerText.Trim()
            readmail = readmail.Replace(sender & "|U;", sender & "|R;")
            nodelist.InnerText = readmail
            doc.Save(mfile)
        Catch ex As Exception


        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when newVersion is strictly greater. For example, 2.1 against 2.0.5
    ''' returns True and equal versions return False. A Nothing newVersion throws inside the Try,
    ''' which makes the result False.
    ''' </summary>
    Public Shared Function IsLatestVersion(newVersion As Version, curVersion As Version) As Boolean
        Try
            If newVersion.CompareTo(curVersion) > 0 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Sign-off needs no work here, and ISMAILPOPUP keeps the value the last SignIn read.
    ''' </summary>
    Public Sub SignOff() Implements IModule.SignOff
    End Sub

    ''' <summary>
    ''' Strips a "(n)" counter before the extension and trims the rest. For example, "report
    ''' (2).pdf" becomes "report.pdf", and an empty "()" is stripped too. A name without a counter
    ''' is returned unchanged.
    ''' </summary>
    Public Shared Function GetOrgFileName(filename As String) As String
        Dim orgFilename As String = filename
        Try
            Dim fileMatch As Match = Regex.Match(filename, "(?<filename>.*?)(?<cnt>\(\d*?\))\.\w*", RegexOptions.IgnoreCase)
            If fileMatch.Success Then
                orgFilename = fileMatch.Groups("filename").Value.Trim() & Path.GetExtension(filename)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return orgFilename
    End Function

    ''' <summary>
    ''' CBool converts the stored string, and "False" is the value used when the setting is absent.
    ''' </summary>
    Public Sub SignIn() Implements IModule.SignIn
        ' The Popup New Mail Window choice MailSettings.CloseMe stored, read once DBHelper has the user's database.
        ISMAILPOPUP = CBool(DBHelper.OMDB.GetSettingsValue("ismailpopup", CStr(False), False))
    End Sub

    Public Sub Disconnect() Implements IModule.Disconnect

    End Sub

    Public Sub Enabled(appDataPath As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements IModule.Enabled

    End Sub

    Public Sub Disabled() Implements IModule.Disabled

    End Sub

    Public Sub DelayExecute() Implements IModule.DelayExecute

    End Sub

    Public Sub MoreDelayExecute() Implements IModule.MoreDelayExecute
    End Sub

    Public Sub LongDelayExecute() Implements IModule.LongDelayExecute

    End Sub

    ''' <summary>
    ''' This function, GetNotificationCount and GetOtherInfo have no Return, so each one returns
    ''' Nothing to the host.
    ''' </summary>
    Public Function GetTabInfo(key As String, Optional includeUsers As Boolean = False) As Plugin.PluginTabInfo Implements IModule.GetTabInfo

    End Function

    Public Function GetNotificationCount(key As String, arg As String, ByRef css As String) As Object Implements IModule.GetNotificationCount

    End Function

    Public Function GetOtherInfo() As Plugin.PluginOtherInfo Implements IModule.GetOtherInfo

    End Function
End Class
