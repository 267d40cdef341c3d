' Prepares a received announcement for display and resolves recipient lists for the mail window.
' AnnouncementReceived reads fields such as _messageId, _tousers, _fileattach, _rmsg and _cclose.
' It registers the form in the host's announcement collection and hides the compose controls. It
' then builds the attachment list from files in the received-files folder, turns the body into
' HTML, picks an alternating background and computes the auto-close stop time. The remaining
' members size the recipient panels and match id strings against UserServices user and group
' lists.
Imports BELREDOR.Common
Imports System.IO
Imports System.Text
Imports BELREDOR.User

Partial Public Class frmMailCompose
    Inherits Plugin.Details
    Implements Plugin.IMailForm

#Region "Message Received"

    ''' <summary>
    ''' Registration runs in its own inner Try, so a failure there is only logged and the panels,
    ''' attachments and body are still laid out afterwards.
    ''' </summary>
    Private Sub AnnouncementReceived()
        Try

            Try
                ChangeBGColorForAPI()

                ' With no message id, the selected user key serves as the id. The "A" prefix keys
                ' the form in the collection, and the ContainsKey check stops a second call for
                ' the same id from adding it twice.
                If _messageId Is Nothing Then _messageId = SelectedUserKey

                Key = "A" & _messageId
                CreatedDate = Now
                If Not _host.AnnouncementCollection.ContainsKey(Key) Then
                    _host.AnnouncementCollection.Add(Key, Me)
                End If

            Catch ex As Exception
                Func.LogData(ex)
            End Try


            HidePanelHeader()

            pnlCompose.Visible = False
            pnlTop.Height = GetPanelTopHeight(True)

            pnlCC.Visible = False
            pnlToolBar.Visible = False
            tsMailCompose.Visible = False
            chkAutoClose.Visible = False
            lblsec.Visible = False
            txtClose.Visible = False
            lblCc.Visible = False
            If _uid = 0 Then
                If _from <> BELREDOR.Common.Modcommon.PRODUCT_NAME Then

                End If
            End If

            lblSend.Visible = False
            pnlTop.Height = GetPanelTopHeight(True)

            If _currentUser Is Nothing Then
                _currentUser = UserServices.GetCurrentUser()
            End If


            ' When the current user sent the announcement, the recipients in _tousers are split on
            ' ";" and shown, and the form is flagged as sent.
            If _currentUser.Name = _from Then
                _isSentAnnouncement = True

                pnlTop.Height = GetPanelTopHeight(True)

                Dim listUser As String()
                listUser = Split(_tousers, ";")
                AddMailInboxNameToFloatLayoutPanel(listUser.ToList())
                RemoveSeparatorInLastControl()

            End If
            pnlCompose.Height = pnlTop.Height
            pnlbt.Height = 0

            Tag = "A"

            ' Turning Nothing into an empty string keeps the Trim call below from throwing.
            If _fileattach Is Nothing Then _fileattach = String.Empty

            If _fileattach.Trim <> "" Then
                _fileattach = Func.ConvertHTMLToCharacter(_fileattach)
                pnlTop.Height = GetPanelTopHeight(True)

                pnlCompose.Height = pnlTop.Height

                Dim imgIcon As Icon
                Dim lvitem As New ListViewItem

                ' Entries are rewritten by MailActions for this message id before they are split
                ' into individual paths.
                _fileattach = MailActions.ConvertToReceivedFilesName(_messageId, _fileattach)

                Dim filename As String
                Dim files() As String
                ' Local storage puts received files under the application path, otherwise under
                ' the temp app-data path, in both cases inside a "Received Files" subfolder.
                Dim folder As String = IIf(ModCommon.ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL, ModCommon.OM_APP_PATH, ModCommon.TEMP_APPDATA_PATH)
                folder = Path.Combine(folder, "Received Files")

                Dim builder As New StringBuilder()
                ' Empty pieces of the split, including the one after a trailing ";", are skipped
                ' by the check inside the loop.
                If Not _fileattach.Contains(";") Then
                    _fileattach = _fileattach & ";"
                End If
                files = _fileattach.Split(";")
                Dim fullfile As String
                ' The loop index i is the position in the split array, so image keys "icn0",
                ' "icn1" and so on stay unique even when empty entries leave gaps.
                For i As Integer = 0 To UBound(files)
                    If Not files(i).Equals("") Then
                        filename = System.IO.Path.GetFileName(files(i))


                        builder.Append(filename).Append(";")
                        ' The path is resolved in this order: the entry itself if it exists;
                        ' otherwise, with local storage, a subfolder named by the received date as
                        ' "yyyyMM" (invariant culture); otherwise the folder root. If the chosen
                        ' path is missing, it falls back to the folder root.
                        If System.IO.File.Exists(files(i)) Then 'if file sent directly,path is full path.
                            fullfile = files(i)
                        Else
                            If (ModCommon.ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL) Then
                                fullfile = Path.Combine(folder, _receiveddate.ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture), filename)
                            Else
                                fullfile = Path.Combine(folder, filename)
                            End If
                        End If
                        If Not System.IO.File.Exists(fullfile) Then
                            fullfile = Path.Combine(folder, filename)
                        End If

                        If System.IO.File.Exists(fullfile) Then
                            imgIcon = Icon.ExtractAssociatedIcon(fullfile)
                        End If

                        ' imgIcon is reset to Nothing after each entry, so an entry whose file
                        ' cannot be found gets the default mail icon rather than the previous
                        ' file's icon.
                        If imgIcon Is Nothing Then
                            imgIcon = My.Resources.mail_32_new
                        End If
                        imlfiles.Images.Add("icn" & i, imgIcon)
                        imgIcon.Dispose()
                        imgIcon = Nothing
                        ' The item's key and Name are the bare file name, its text is the TrimFile
                        ' form and its Tag is the resolved full path.
                        lvitem = lsvAttach.Items.Add(filename, TrimFile(filename), "icn" & i)

                        lvitem.Tag = fullfile
                        lvitem.Name = filename
                    End If
                Next i
                ' After the loop, _fileattach holds only bare file names, each followed by ";",
                ' for example "a.txt;b.pdf;".
                If builder.Length > 0 Then
                    _fileattach = builder.ToString
                End If


                pnlTop.Height = GetPanelTopHeight(True)

                pnlTop.Height = GetPanelTopHeight(True)
                pnlTop.Height = GetPanelTopHeight(True)
                pnlTop.Height = GetPanelTopHeight(True)
            End If
            pnlCompose.Height = pnlTop.Height
            txtMail.Visible = False

            ' The body goes through the HTML helpers in order: PRE wrapping with the text format
            ' and right-to-left flag, the registered sign, URL conversion, local paths and emoji
            ' images.
            Dim msg As String
            msg = _rmsg
            msg = msg.Replace(vbCr, "")
            msg = msg.Replace(vbCrLf, "<br>")

            msg = HtmlHelper.ReplaceToPRE(msg, _txtformat, Func.IsRTL(msg))

            msg = HtmlHelper.ReplaceRegisteredSign(msg)
            ' API notifications use ConvertUrl, while other announcements have their URLs
            ' converted to links.
            If _isApiNotify = True Then
                msg = Pathing.ConvertUrl(msg)
            Else
                msg = Pathing.ConvertUrlsToLinks(msg)
            End If

            msg = Pathing.ConvertLocalPath(msg)
            msg = ReplaceEmojiSymbolToImage(msg)

            SetBodyHeight()
            ' In the host's default view with grouped announcements, the minimum height becomes
            ' 150 and the width is left unchanged.
            If _host.GetDefaultView AndAlso _host.GetGroupAnnouncement Then
                MinimumSize = New Size(MinimumSize.Width, 150)
            End If

            'Background color
            If (_host.AnnouncementCollection.Count + 1) Mod 2 <> 0 Then
                If _defaultView Then
                    ChangeBackgroundforAnnouncement(ColorTranslator.FromHtml("#f7f7f7"))
                Else
                    colorchange = True
                End If
            End If

            ' _cclose is a number of seconds. For values over 60 it is split into hours, minutes
            ' and seconds: 3725 gives 62 minutes and 5 seconds, then 1 hour and 2 minutes. Values
            ' of 60 or less add one second, so 30 becomes 31. A non-numeric value makes CInt
            ' throw, and the outer Catch logs it.
            If _cclose <> "" Then
                pnlToolBar.Visible = True
                pnlTop.Height = pnlTop.Height + 10
                Dim closeSeconds As Integer = CInt(_cclose)
                Select Case closeSeconds
                    Case Is > 60
                        _seconds = closeSeconds
                        _minutes = _seconds \ 60
                        _seconds -= _minutes * 60
                        _hours = _minutes \ 60
                        _minutes -= _hours * 60
                    Case Else
                        _hours = 0
                        _minutes = 0
                        _seconds = Val(closeSeconds) + 1

                End Select
                ' The stop time is the current time plus the hours, minutes and seconds worked out
                ' above.
                _stoptime = Now

                _stoptime = DateAdd("h", _hours, _stoptime)
                _stoptime = DateAdd("n", _minutes, _stoptime)
                _stoptime = DateAdd("s", _seconds, _stoptime)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


#End Region

#Region "Adjust Mail Window"


    ''' <summary>
    ''' SuspendLayout and ResumeLayout wrap the two height updates, so the form lays out once rather
    ''' than after each change.
    ''' </summary>
    Private Sub AdjustMailSpace()
        Try
            If _mailsame Then
            End If

            SuspendLayout()

            SetToUserHeight()
            SetCCUserHeight()

            If _mailsent Then

            End If

            ResumeLayout()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    Private Sub ResetToCCHeight()
        Try

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    Private Sub SetToUserHeight()
        Try

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetCCUserHeight()
        Try

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' The panel holds 32 pixels for one row. If any label has a Top above 0, it has wrapped to a
    ''' second row, and the result becomes 32 + 42 = 74. Each control is cast to Label.
    ''' </summary>
    Private Function GetFlowLayoutPanelHeightTo(ByVal flp As FlowLayoutPanel) As Integer
        Dim panelHeight As Integer
        panelHeight = 32
        For Each Item As Label In flp.Controls
            If Item.Top > 0 Then
                panelHeight = panelHeight + (panelHeight + 10)
                Exit For
            End If
        Next
        Return panelHeight
    End Function

    ''' <summary>
    ''' Same rule as the To panel with a 30-pixel base, so a wrapped CC row gives 30 + 40 = 70.
    ''' </summary>
    Private Function GetFlowLayoutPanelHeightCC(ByVal flp As FlowLayoutPanel) As Integer
        Dim panelHeight As Integer
        panelHeight = 30
        For Each Item As Label In flp.Controls
            If Item.Top > 0 Then
                panelHeight = panelHeight + (panelHeight + 10)
                Exit For
            End If
        Next
        Return panelHeight
    End Function

    Private Function GetToMailUsersHide() As Integer
        Return 25
    End Function

    ''' <summary>
    ''' Sums the heights of the visible panels into pnlCompose.Height and returns it. The isnew flag
    ''' counts the To, CC and subject panels even when they are hidden. If the To panel is neither
    ''' visible nor new, the sum starts from pnlCompose's current height. An attachment panel of
    ''' height 0 adds 90. After a logged exception the function returns 0.
    ''' </summary>
    Public Function GetComposeHeight(Optional isnew As Boolean = False) As Integer
        Try
            If pnlto.Visible OrElse isnew Then
                pnlCompose.Height = pnlto.Height
            End If
            If pnlCC.Visible OrElse isnew Then
                pnlCompose.Height = pnlCompose.Height + pnlCC.Height
            End If
            If pnlSubject.Visible OrElse isnew Then
                pnlCompose.Height = pnlCompose.Height + pnlSubject.Height
            End If
            If pnlAttach.Visible Then
                If pnlAttach.Height > 0 Then
                    pnlCompose.Height = pnlCompose.Height + pnlAttach.Height
                Else
                    pnlCompose.Height = pnlCompose.Height + 60
                    pnlCompose.Height = pnlCompose.Height + 30
                End If
            End If
            Return pnlCompose.Height
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Ids in _tusers may follow ";" or ":". They are matched against user ids and group ids to
    ''' collect names. listNames keeps the entries of usersList that match neither a resolved user
    ''' name nor a resolved group name.
    ''' </summary>
    Private Sub AddMailInboxNameToFloatLayoutPanel(ByVal usersList As List(Of String))
        Try
            Dim listUsers = New List(Of String)()
            Dim listGroups = New List(Of String)()
            Dim listNames = New List(Of String)()
            Dim inboxName As String = _tusers

            Dim uList = UserServices.GetUserList()
            Dim gList = UserServices.GetGroupList()

            ' A leading ";" lets the first id match ";id;", and a trailing ";" lets the last one
            ' match. For example, "3;x:7" matches user or group 3 and 7.
            If Not inboxName.StartsWith(";") Then
                inboxName = ";" & inboxName
            End If
            If Not inboxName.EndsWith(";") Then inboxName &= ";"

            listUsers = (
                From a In uList
                Where (inboxName.Contains(";" & a.UserId & ";") OrElse inboxName.Contains(":" & a.UserId & ";"))
                Select a.Name
                ).ToList

            listGroups = (
                From a In gList
                Where (inboxName.Contains(":" & a.UserGroupId & ";") OrElse inboxName.Contains(";" & a.UserGroupId & ";"))
                Select a.Groupname
                ).ToList

            listNames = (
                From a In usersList
                Where (Not listUsers.Contains(a) AndAlso Not listGroups.Contains(a))
                Select a
                ).ToList

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Selects the names of users and groups whose ids appear in usersList.
    ''' </summary>
    Private Sub AddMailInboxNameToCCFloatLayoutPanel(ByVal usersList As List(Of String))
        Try
            Dim listCUsers = New List(Of String)()
            Dim listCGroups = New List(Of String)()
            Dim uList = UserServices.GetUserList()
            Dim gList = UserServices.GetGroupList()

            listCUsers = (
                From a In uList
                Where (usersList.Contains(a.UserId))
                Select a.Name
                ).ToList

            listCGroups = (
                From a In gList
                Where (usersList.Contains(a.UserGroupId))
                Select a.Groupname
                ).ToList

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' A numeric entry is looked up as a user id. Any other entry is looked up by name, and that
    ''' user's id is then checked against _tusers with a leading ";" added. A blank entry returns at
    ''' once.
    ''' </summary>
    Private Sub AddMailInboxNameToListView(ByVal st As String)

        Try
            Dim name As String
            name = st.Trim
            If String.IsNullOrEmpty(name) Then Return


            If IsNumeric(name) Then
                Dim user As UserInfo = Nothing
                user = UserServices.GetUser(CInt(name))
                If user IsNot Nothing Then
                End If
            Else
                Dim user As UserInfo = UserServices.GetUserByName(name)
                Dim inboxName As String = _tusers

                If Not inboxName.StartsWith(";") Then
                    inboxName = ";" & inboxName
                End If
                If user IsNot Nothing Then
                    If inboxName.Contains(";" & user.UserId & ";") Then
                    End If
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' CInt throws on a non-numeric entry, and that exception is logged rather than raised.
    ''' </summary>
    Private Sub AddMailInboxNameCCListView(ByVal st As String)
        Try
            If String.IsNullOrEmpty(st.Trim) Then Return

            UserServices.GetUser(CInt(st))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Each entry is "id" or "name", optionally followed by "|R" for a resent item. Numeric first
    ''' parts are resolved to a user name, and an unknown id leaves the name empty. The entry is
    ''' then put into one of several groups.
    ''' </summary>
    Private Sub AddMailSentUsersToFlowLayoutPanel(ByVal usersList As List(Of String))
        Try
            Dim listUsers = New List(Of String)()
            Dim listGroups = New List(Of String)()
            Dim listOutBoxNames = New List(Of String)()
            Dim sentName As String
            Dim mUsers As List(Of String) = New List(Of String)()
            Dim tusersBounded As String = ";" & _tusers & ";"

            Dim hasInBox = False
            Dim hasOutBox = False

            ' An empty or Nothing TogUsers becomes ";". Otherwise the value is wrapped as ";a;b;",
            ' so every name can be matched as a whole ";name;" entry.
            If Not Strings.Right(TogUsers, 1).Equals(";") Then
                TogUsers = TogUsers & ";"
            End If
            If Not Strings.Left(TogUsers, 1).Equals(";") Then
                TogUsers = ";" & TogUsers
            End If

            If usersList.Count = 0 Then Return

            For Each user As String In usersList
                If String.IsNullOrEmpty(user.Trim()) Then Continue For

                Dim nameAr = user.Split("|")
                ' find id of user
                sentName = String.Empty
                If IsNumeric(nameAr(0)) Then
                    Dim usrName = UserServices.GetUser(CLng(nameAr(0)))
                    If usrName IsNot Nothing Then
                        sentName = usrName.Name
                    End If
                Else
                    sentName = nameAr(0)
                End If
                Dim resent As Boolean = False
                If nameAr.Length > 1 Then
                    If nameAr(1) = "R" Then
                        resent = True
                    End If
                End If

                ' If ToUsers is not an all-users value, has no "(" and does not list the name, the
                ' entry is matched by id against _tusers. For example, "12|R" with _tusers "5;12"
                ' matches ";12;" and goes to mUsers. A miss sets hasInBox. Otherwise the name is
                ' matched against TogUsers, and a miss sets hasOutBox.
                If Not IsContiainAllUsers(ToUsers) AndAlso
                    Not ToUsers.Contains("(") AndAlso
                    Not (";" & ToUsers).Contains(";" & sentName & ";") Then
                    If resent Then
                        ' Resent matches go to mUsers and plain matches go to listOutBoxNames. An
                        ' empty resolved name always counts as a miss.
                        If (tusersBounded.Contains(";" & nameAr(0) & ";") OrElse tusersBounded.Contains(":" & nameAr(0) & ";")) AndAlso Not sentName.Equals("") Then
                            mUsers.Add(sentName)
                        Else
                            hasInBox = True
                        End If
                    Else
                        If (tusersBounded.Contains(";" & nameAr(0) & ";") OrElse tusersBounded.Contains(":" & nameAr(0) & ";")) AndAlso Not sentName.Equals("") Then
                            listOutBoxNames.Add(sentName)
                        Else
                            hasInBox = True
                        End If
                    End If
                Else
                    If resent Then
                        ' Resent names listed in TogUsers go to listGroups and the others go to
                        ' listUsers.
                        If TogUsers.Contains(";" & sentName & ";") AndAlso Not sentName.Equals("") Then
                            listGroups.Add(sentName)
                        Else
                            hasOutBox = True
                        End If
                    Else
                        If TogUsers.Contains(";" & sentName & ";") AndAlso Not sentName.Equals("") Then
                            listUsers.Add(sentName)
                        Else
                            hasOutBox = True
                        End If
                    End If

                End If
            Next

            ' Splitting _tusers on ";" leaves ids and names; only non-numeric, non-empty pieces
            ' are passed on.
            If hasInBox OrElse Not _tusers.Equals("") Then

                Dim usersAr As String()
                usersAr = _tusers.Split(";")


                usersAr.Where(Function(u) Not IsNumeric(u) AndAlso Not u.Equals("")).ToList().ForEach(Sub(u)
                                                                                                      End Sub)
            End If

            ' Empty pieces from the ";" wrapping added above are filtered out before each name is
            ' passed on.
            If hasOutBox OrElse Not TogUsers.Equals("") Then
                Dim cUsersAr As String()
                cUsersAr = TogUsers.Split(";")
                cUsersAr.Where(Function(u) Not u.Equals("")).ToList().ForEach(Sub(u)
                                                                              End Sub)
            End If


        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub RemoveSeparatorInLastControl()
        Try
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A "|R" anywhere in the entry marks it as resent and greys its colour. An unknown numeric id
    ''' leaves sentName Nothing, which concatenates as an empty string, so only a comma is added to
    ''' usersname.
    ''' </summary>
    Private Sub AddMailSentNameToListView(ByVal st As String)
        Try
            If st.Trim <> "" Then
                Dim usersAr As String()
                usersAr = _tusers.Split(";")

                Dim nameAr As String()
                nameAr = st.Split("|")

                Dim sentName As String


                If IsNumeric(nameAr(0)) Then
                    Dim usrName = UserServices.GetUser(CLng(nameAr(0)))
                    If usrName IsNot Nothing Then
                        sentName = usrName.Name
                    End If
                Else
                    sentName = nameAr(0)
                End If
                Dim resent As Boolean = False
                Dim foreColor = Template.FORE_COLOR
                If st.Contains("|") AndAlso st.Contains("|R") Then
                    foreColor = Color.DarkGray
                    resent = True
                End If
                If Not IsContiainAllUsers(ToUsers) AndAlso Not ToUsers.Contains("(") AndAlso Not (";" & ToUsers).Contains(";" & sentName & ";") Then

                End If
                usersname = usersname & sentName & ","
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
