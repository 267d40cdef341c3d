' Prepares this mail form to show a received or sent announcement, and resolves recipient lists
' against the user and group directory. AnnouncementReceived is the main path. It registers the
' form in the host's AnnouncementCollection, hides compose-only controls, loads the attachments
' into the list view with their icons, turns the raw message text into display HTML and, when an
' auto-close value is present, works out a stop time. The height helpers size panels from their
' child layout. The recipient helpers share one convention: ids are matched as ";id;" inside a
' semicolon-separated string such as _tusers or TogUsers, and a "|R" suffix marks a cc entry.
Imports BELREDOR
Imports BELREDOR.Common.Func
Imports System.Runtime.InteropServices
Imports System.IO
Imports BELREDOR.User
Imports BELREDOR.Packet
Imports System.Text

Partial Public Class frmMailCompose : Inherits BELREDOR.Plugin.Details
    Implements Plugin.IMailForm

    ''' <summary>
    ''' Win32 declaration of shell32's ExtractAssociatedIcon, which returns a handle to the icon
    ''' associated with the file named in iconPath; index is passed by reference so the shell can
    ''' write an icon index back.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function ExtractAssociatedIcon(ByVal hInst As IntPtr, ByVal iconPath As Text.StringBuilder, ByRef index As Short) As IntPtr
    End Function

    ''' <summary>
    ''' Lays the form out as a read-only announcement; the inner Try isolates collection
    ''' registration so a failure there is logged and the layout work below still runs.
    ''' </summary>
    Private Sub AnnouncementReceived()
        Try
            Try
                ChangeBGColorForAPI()


                ' Without a message id the selected user key is used, so the collection key below
                ' is always built from a value; for example id "42" gives the key "A42".
                If _messageId Is Nothing Then
                    _messageId = SelectedUserKey
                End If

                Key = "A" & _messageId
                CreatedDate = Now

                ' The ContainsKey check keeps a repeated call for the same announcement from
                ' raising a duplicate-key error on Add.
                If Not _host.AnnouncementCollection.ContainsKey(Key) Then
                    _host.AnnouncementCollection.Add(Key, Me)
                End If
            Catch ex As Exception
                LogData(ex)
            End Try

            ' Announcements are read-only, so the compose panel, toolbar, cc row and auto-close
            ' controls are all hidden before the top panel is sized.
            HidePanelHeader()
            pnlCompose.Visible = False
            pnlTop.Height = GetPanelTopHeight(True)

            pnlCC.Visible = False
            pnlToolBar.Visible = False 'set as false for announcement
            tsMailCompose.Visible = False
            chkAutoClose.Visible = False
            lblsec.Visible = False
            txtClose.Visible = False
            lblCc.Visible = False
            If _uid = 0 Then
                If _from = BELREDOR.Common.Modcommon.PRODUCT_NAME Then
                Else

                End If
            End If
            lblSend.Visible = False
            pnlTop.Height = GetPanelTopHeight(True)


            ' The current user is loaded only on first need and reused afterwards.
            If _currentUser Is Nothing Then
                _currentUser = BELREDOR.User.UserServices.GetCurrentUser()
            End If

            ' When the current user is the sender, the announcement counts as a sent one, and its
            ' recipients from _tousers are listed instead of a sender header.
            If _currentUser.Name = _from Then
                _isSentAnnouncement = True
                pnlTop.Height = GetPanelTopHeight(True)
                Dim tousersArray As String() = Split(_tousers, ";")
                AddMailInboxNameToFloatLayoutPanel(tousersArray.ToList)
                RemoveSeparatorInLastControl()

            End If

            pnlCompose.Height = pnlTop.Height
            pnlbt.Height = 0
            Me.Tag = "A"
            ' Normalizing Nothing to an empty string lets the Trim test below run without a null
            ' check.
            If _fileattach Is Nothing Then
                _fileattach = String.Empty
            End If
            If _fileattach.Trim <> "" Then
                _fileattach = ConvertHTMLToCharacter(_fileattach)
                pnlTop.Height = GetPanelTopHeight(True)
                pnlCompose.Height = pnlTop.Height
                _fileattach = MailActions.ConvertToReceivedFilesName(_messageId, _fileattach)
                ' The base folder for received files depends on
                ' ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL: the application path when it is set, the
                ' temporary app-data path otherwise.
                Dim Filedest As String = IO.Path.Combine(IIf(ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL, OM_APP_PATH, TEMP_APPDATA_PATH), "Received Files")

                Dim newFileName As String
                Dim FileToOpen As String
                Dim sb As New StringBuilder

                ' A single path gets a trailing ";" so Split always works the same way; "a.txt"
                ' becomes "a.txt;", splits to {"a.txt", ""}, and the empty entry is skipped by the
                ' check inside the loop.
                If Not _fileattach.Contains(";") Then
                    _fileattach = _fileattach & ";"
                End If
                Dim f() As String = _fileattach.Split(";"c)
                For i As Integer = 0 To UBound(f)
                    If f(i).Equals("") = False Then
                        newFileName = Path.GetFileName(f(i))
                        sb.Append(newFileName).Append(";")
                        ' The path is resolved in order: the stored path if that file exists;
                        ' otherwise, with local storage, a yyyyMM subfolder named from the
                        ' received date; otherwise the flat Received Files folder.
                        If IO.File.Exists(f(i)) Then
                            FileToOpen = f(i)
                        Else
                            If ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL Then
                                FileToOpen = IO.Path.Combine(Filedest, _receiveddate.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture), newFileName)
                            Else
                                FileToOpen = IO.Path.Combine(Filedest, newFileName)
                            End If
                        End If

                        ' If the dated subfolder holds no such file, it falls back to the flat
                        ' Received Files folder, so FileToOpen always has a value even when no
                        ' file is found.
                        If Not IO.File.Exists(FileToOpen) Then
                            FileToOpen = IO.Path.Combine(Filedest, newFileName)
                        End If

                        ' The icon comes from the resolved file when it exists, and from the
                        ' bundled mail icon otherwise.
                        Dim ii As Icon = Nothing
                        If IO.File.Exists(FileToOpen) Then ii = System.Drawing.Icon.ExtractAssociatedIcon(FileToOpen)


                        If ii Is Nothing Then ii = My.Resources.mail_32_new

                        ' The image key "icn" plus the loop index links each list view item to its
                        ' icon; the entry at index 1 uses "icn1". Empty entries leave gaps in the
                        ' numbering but never share a key.
                        imlfiles.Images.Add("icn" & i.ToString, ii)
                        ii.Dispose()


                        ' The visible text is the shortened name from TrimFile; the full file name
                        ' is the item key and Name, and Tag keeps the resolved path for opening
                        ' the file.
                        Dim vi As ListViewItem = lsvAttach.Items.Add(newFileName, TrimFile(newFileName), "icn" & i.ToString)

                        vi.Tag = FileToOpen
                        vi.Name = newFileName
                    End If
                Next

                ' After the loop _fileattach holds bare file names, so "C:\x\a.txt;b.doc" becomes
                ' "a.txt;b.doc;".
                If sb.Length > 0 Then
                    _fileattach = sb.ToString()

                End If
                pnlTop.Height = GetPanelTopHeight(True)
                pnlTop.Height = GetPanelTopHeight(True)
                pnlTop.Height = GetPanelTopHeight(True)
                pnlTop.Height = GetPanelTopHeight(True)

            End If
            pnlCompose.Height = pnlTop.Height

            txtMail.Visible = False
            ' The raw message goes through a fixed chain: line-break handling, PRE wrapping driven
            ' by the text format and right-to-left detection, registered-sign replacement, URL
            ' conversion, local paths, then emoji images.
            Dim formatHTML As String = _rmsg
            formatHTML = formatHTML.Replace(Chr(13), "")
            formatHTML = formatHTML.Replace(Chr(13) & Chr(10), "<br>")
            formatHTML = HtmlHelper.ReplaceToPRE(formatHTML, _txtformat, BELREDOR.Common.Func.IsRTL(formatHTML))
            formatHTML = HtmlHelper.ReplaceRegisteredSign(formatHTML)
            ' API notifications get plain URL conversion; other announcements have their URLs
            ' turned into clickable links.
            If _isApiNotify Then
                formatHTML = Pathing.ConvertUrl(formatHTML)
            Else
                formatHTML = Pathing.ConvertUrlsToLinks(formatHTML)
            End If

            formatHTML = Pathing.ConvertLocalPath(formatHTML)
            formatHTML = ReplaceEmojiSymbolToImage(formatHTML)
            SetBodyHeight()

            If _host.GetDefaultView() AndAlso _host.GetGroupAnnouncement() = True Then
                Me.MinimumSize = New Size(Me.MinimumSize.Width, 150)
            End If

            ' Backgrounds alternate by collection size: with 2 announcements registered, (2 + 1)
            ' Mod 2 = 1 and this one is shaded; with 1, it is not. Default view applies the color
            ' at once; otherwise only the colorchange flag is set.
            If ((_host.AnnouncementCollection.Count + 1) Mod 2 <> 0) Then
                If _defaultView = True Then
                    ChangeBackgroundforAnnouncement(ColorTranslator.FromHtml("#f7f7f7"))
                Else
                    colorchange = True
                End If
            End If

            ' _cclose holds the auto-close delay in seconds; a non-numeric value makes CInt throw,
            ' and the outer Catch logs it, so no stop time is set.
            If _cclose <> "" Then
                pnlToolBar.Visible = True
                pnlTop.Height = pnlTop.Height + 10
                Dim timer As Integer = CInt(_cclose)

                ' Delays over 60 seconds are split into hours, minutes and seconds; 3725 gives 62
                ' minutes and 5 seconds, then 1 hour and 2 minutes. Delays of 60 or less get one
                ' extra second, so 30 becomes 31.
                If timer > 60 Then
                    _seconds = timer
                    _minutes = _seconds \ 60
                    _seconds = _seconds - _minutes * 60
                    _hours = _minutes \ 60
                    _minutes = _minutes - _hours * 60
                Else
                    _hours = 0
                    _minutes = 0
                    _seconds = CLng(Val(timer) + 1)
                End If

                ' The stop time is the current time plus the hour, minute and second parts added
                ' in turn.
                _stoptime = Now
                _stoptime = DateAdd("h", _hours, _stoptime)
                _stoptime = DateAdd("n", _minutes, _stoptime)
                _stoptime = DateAdd("s", _seconds, _stoptime)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub AdjustMailSpace()
        Try
            If _mailsame Then
            End If

            ' Layout is suspended so both height adjustments are applied in a single layout pass.
            Me.SuspendLayout()
            SetToUserHeight()
            SetCCUserHeight()
            If _mailsent Then
            End If
            Me.ResumeLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ResetToCCHeight()
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SetToUserHeight()
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub SetCCUserHeight()
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 32 for a single row of recipient labels. If any label has Top &gt; 0, meaning it
    ''' wrapped to a lower row, it returns 32 + (32 + 10) = 74. Every child control must be a Label,
    ''' because the For Each casts each one.
    ''' </summary>
    Private Function GetFlowLayoutPanelHeightTo(ByVal flp As FlowLayoutPanel) As Integer
        Dim height As Integer = 32
        For Each ctrl As Label In flp.Controls

            If ctrl.Top > 0 Then
                height += (height + 10)
                Exit For
            End If
        Next
        Return height
    End Function
    ''' <summary>
    ''' Same rule as the To panel with a base of 30, so a wrapped cc panel measures 30 + 40 = 70.
    ''' </summary>
    Private Function GetFlowLayoutPanelHeightCC(ByVal flp As FlowLayoutPanel) As Integer
        Dim height As Integer = 30
        For Each ctrl As Label In flp.Controls

            If ctrl.Top > 0 Then
                height += (height + 10)
                Exit For
            End If
        Next
        Return height
    End Function
    'for the to address the height was set as 25
    Private Function GetToMailUsersHide() As Integer
        Return 25
    End Function
    ' for the composing year,it will add all control height and include the pnlcompose.

    Public Function GetComposeHeight(Optional ByVal isnew As Boolean = False) As Integer
        Dim composeHeight As Integer
        Try
            If pnlto.Visible OrElse isnew Then
                pnlCompose.Height = pnlto.Height
            End If

            If pnlCC.Visible OrElse isnew Then
                pnlCompose.Height += pnlCC.Height
            End If
            If pnlSubject.Visible OrElse isnew Then
                pnlCompose.Height += pnlSubject.Height
            End If
            If pnlAttach.Visible Then
                If pnlAttach.Height > 0 Then
                    pnlCompose.Height += pnlAttach.Height
                Else
                    pnlCompose.Height += 60
                    pnlCompose.Height += 30
                End If
            End If
            composeHeight = pnlCompose.Height
        Catch ex As Exception
            LogData(ex)
        End Try
        Return composeHeight
    End Function
    ''' <summary>
    ''' Sorts recipients into names of users whose id is in _tusers, names of groups whose id is in
    ''' _tusers, and non-empty entries of usersList not found there. With _tusers "5;7" padded to
    ''' ";5;7;", user 5 matches while the entry "sales" goes to the not-connected list.
    ''' </summary>
    Private Sub AddMailInboxNameToFloatLayoutPanel(ByVal usersList As List(Of String))
        ' for new mail send ,add user name into Flp_ToUser flowlayoutpanel.
        Try
            Dim mailconnected As New List(Of String)
            Dim mailconnectedgroup As New List(Of String)
            Dim mailaddressnotconnected As New List(Of String)
            Dim tuserList As String = _tusers
            Dim usersArrayList As List(Of User.UserInfo) = UserServices.GetUserList()
            Dim groupList As List(Of User.GroupInfo) = UserServices.GetGroupList()
            ' A leading ";" lets the first id match the ";id;" test, and a trailing ";" lets the
            ' last id match.
            If Not tuserList.StartsWith(";") Then tuserList = ";" & tuserList
            If Not tuserList.EndsWith(";") Then tuserList &= ";"
            mailconnected = usersArrayList.Where(Function(u) tuserList.Contains(";" & u.UserId & ";")).Select(Function(u) u.Name).ToList
            mailconnectedgroup = groupList.Where(Function(u) tuserList.Contains(";" & u.GroupID & ";")).Select(Function(u) u.Groupname).ToList
            mailaddressnotconnected = usersList.Where(Function(u) Not tuserList.Contains(";" & u & ";") AndAlso Not u.Equals("")).Select(Function(u) u).ToList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the To version, TogUsers is not padded here, so an id at its very start or end
    ''' matches only if TogUsers already has the surrounding semicolons, as
    ''' AddMailSentUsersToFlowLayoutPanel leaves it.
    ''' </summary>
    Private Sub AddMailInboxNameToCCFloatLayoutPanel(ByVal usersList As List(Of String))
        ' for new mail send ,add user name into Flp_ToUser flowlayoutpanel.
        Try
            Dim mailconnected As New List(Of String)
            Dim mailconnectedgroup As New List(Of String)

            Dim usersArrayList As List(Of User.UserInfo) = UserServices.GetUserList()
            Dim groupList As List(Of User.GroupInfo) = UserServices.GetGroupList()
            mailconnected = usersArrayList.Where(Function(u) TogUsers.Contains(";" & u.UserId & ";")).Select(Function(u) u.Name).ToList
            mailconnectedgroup = groupList.Where(Function(u) TogUsers.Contains(";" & u.GroupID & ";")).Select(Function(u) u.Groupname).ToList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub AddMailInboxNameToListView(ByVal st As String)
        ' for new mail send ,add user name into lblmailusers_tos listview.
        Try

            Dim receive As String = st.Trim
            If String.IsNullOrEmpty(receive) Then Return
            Dim usr As UserInfo

            ' A numeric entry is treated as a user id and looked up by id; any other text is
            ' looked up by user name.
            If IsNumeric(receive) Then 'uid
                usr = Nothing
                usr = BELREDOR.User.UserServices.GetUser(CType(receive, Integer))
                If usr Is Nothing = False Then
                End If


                Return
            Else
                usr = BELREDOR.User.UserServices.GetUserByName(receive)
                Dim tuserList As String = _tusers
                If Not tuserList.StartsWith(";") Then tuserList = ";" & tuserList
                If usr Is Nothing = False Then
                    If tuserList.Contains(";" & usr.UserId & ";") Then
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub AddMailInboxNameCCListView(ByVal st As String)
        ' for Add cc useraname into lblmailusers_cc listview.
        Try

            If String.IsNullOrEmpty(st.Trim) Then Return
            Dim usr As User.UserInfo = Nothing

            ' The entry is converted straight to Integer, so non-numeric text throws, and the
            ' exception is caught and logged.
            usr = BELREDOR.User.UserServices.GetUser(CType(st, Integer))

            Return

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each entry is "id" or "name", optionally followed by "|R" to mark a cc user; a numeric first
    ''' part is resolved to a user name through UserServices.
    ''' </summary>
    Private Sub AddMailSentUsersToFlowLayoutPanel(ByVal usersList As List(Of String))
        ' for sent mail, add users to flow layout panel 
        Try
            Dim mailconnectedgroupToInList As New List(Of String)
            Dim mailconnectedgroupcc As New List(Of String)
            Dim mailaddressconnected As New List(Of String)
            Dim mailconnected As New List(Of String)
            Dim mailAddressNotConnected As Boolean = False
            Dim mailAddressCCNotConnected As Boolean = False
            Dim isccaddress As Boolean ' To Judge the User is cc or not
            ' TogUsers itself is padded on both sides, so a Nothing or empty value becomes ";" and
            ' later ";name;" tests can match its first and last entries.
            If Not Microsoft.VisualBasic.Right(TogUsers, 1).Equals(";") Then TogUsers &= ";"
            If Not Microsoft.VisualBasic.Left(TogUsers, 1).Equals(";") Then TogUsers = ";" & TogUsers
            ' user may be removed from the group
            If (usersList.Count = 0) Then Return

            For Each currentUser As String In usersList
                If Not String.IsNullOrEmpty(currentUser.Trim) Then
                    Dim parts As String() = currentUser.Split("|"c)
                    Dim usernam As String = String.Empty
                    isccaddress = False

                    If IsNumeric(parts(0)) Then
                        Dim groupUser As User.UserInfo = User.UserServices.GetUser(CType(parts(0), Long))
                        If groupUser Is Nothing = False Then usernam = groupUser.Name

                    Else
                        usernam = parts(0)
                    End If

                    If parts.Length > 1 Then
                        If parts(1) = "R" Then
                            isccaddress = True
                        End If
                    End If
                    ' Entries go against _tusers unless ToUsers is an all-users value, contains
                    ' "(", or already lists the name; in those cases they are checked against
                    ' TogUsers.
                    If Not IsContiainAllUsers(Me.ToUsers) AndAlso Not Me.ToUsers.Contains("(") AndAlso Not (";" & Me.ToUsers).Contains(";" & usernam & ";") Then
                        ' cc is connected
                        If isccaddress Then
                            ' sent report to cc user who is connected
                            If ((";" & _tusers & ";").Contains(";" & parts(0) & ";") OrElse (";" & _tusers & ";").Contains(":" & parts(0) & ";")) AndAlso Not usernam.Equals("") Then
                                mailconnected.Add(usernam)
                            Else
                                mailAddressNotConnected = True

                            End If
                            ' to report
                        Else
                            ' sent report ,need to view the address of connected users
                            If ((";" & _tusers & ";").Contains(";" & parts(0) & ";") OrElse (";" & _tusers & ";").Contains(":" & parts(0) & ";")) AndAlso Not usernam.Equals("") Then
                                mailaddressconnected.Add(usernam)

                            Else
                                ' sent report ,need to view address of unconnected users.
                                mailAddressNotConnected = True
                            End If
                        End If
                    Else
                        If isccaddress Then
                            If TogUsers.Contains(";" & usernam & ";") AndAlso Not usernam.Equals("") Then
                                mailconnectedgroupcc.Add(usernam)
                            Else
                                mailAddressCCNotConnected = True
                            End If

                            ' sent report for the to group names.
                        Else
                            If TogUsers.Contains(";" & usernam & ";") AndAlso Not usernam.Equals("") Then
                                mailconnectedgroupToInList.Add(usernam)
                            Else
                                mailAddressCCNotConnected = True
                            End If
                        End If
                    End If
                End If
            Next

            ' Non-numeric entries of _tusers, such as plain addresses, go to the To list;
            ' "5;sales" contributes "sales". The test is true whenever _tusers is non-empty.
            If mailAddressNotConnected OrElse Not _tusers.Equals("") Then
                Dim col = _tusers.Split(";"c).Where(Function(u) Not IsNumeric(u) AndAlso Not u.Equals("")).ToList
                col.ForEach(Sub(currentAddress As String)
                                mailconnectedgroupToInList.Add(currentAddress)

                            End Sub)
            End If
            ' Because TogUsers was padded above to at least ";", this branch runs whenever the
            ' method gets this far, adding its non-numeric entries to the cc list.
            If mailAddressCCNotConnected OrElse Not TogUsers.Equals("") Then
                Dim col = TogUsers.Split(";"c).Where(Function(u) Not IsNumeric(u) AndAlso Not u.Equals("")).ToList
                col.ForEach(Sub(currentAddress As String)
                                mailconnectedgroupcc.Add(currentAddress)
                            End Sub)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveSeparatorInLastControl()
        Try


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resolves one sent recipient to a display name, greys it for a "|R" cc entry, and appends the
    ''' name and a comma to usersname. If an id matches no user, newParts stays Nothing and only ","
    ''' is appended.
    ''' </summary>
    Private Sub AddMailSentNameToListView(ByVal st As String)
        ' for sent mail, add  user name
        Try
            Dim addreceive As String = st.Trim()
            If Not addreceive = "" Then
                Dim usernames As String() = _tusers.Split(";"c)
                Dim parts As String() = st.Split("|"c)
                Dim newParts As String

                If IsNumeric(parts(0)) Then
                    Dim gUser As User.UserInfo = BELREDOR.User.UserServices.GetUser(CType(parts(0), Long))
                    If gUser Is Nothing = False Then newParts = gUser.Name

                Else
                    ' some vendors may send username instead of UserId
                    newParts = parts(0)

                End If

                Dim textForeColor As Color = BELREDOR.Common.Template.FORE_COLOR
                If st.Contains("|") AndAlso st.Contains("|R") Then
                    textForeColor = Color.DarkGray
                End If


                If Not IsContiainAllUsers(Me.ToUsers) AndAlso Not Me.ToUsers.Contains("(") AndAlso Not (";" & Me.ToUsers).Contains(";" & newParts & ";") Then

                Else
                End If
                usersname &= newParts & ","
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
