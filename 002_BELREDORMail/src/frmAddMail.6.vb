Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.User.UserServices
Imports System.IO
Imports System.Text

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Shows a received announcement in this mail form and sizes the form's recipient, CC and
    ''' attachment panels. AnnouncementReceived registers the form in the host's announcement
    ''' collection, hides the compose controls, lists recipients when the current user is the
    ''' sender, and builds attachment items with icons. It then turns the message text into HTML,
    ''' passing it through this function, which calls the page script "emoconvertt2" in webrMail and
    ''' keeps the original text if the script returns nothing or the document is not loaded. The
    ''' height helpers derive pnlTop.Height from the photo, To, CC and file panels, so they read
    ''' correct values only after the AddMailInboxName methods have filled the flow panels.
    ''' </summary>
    Public Function ReplaceEmojiSymbolToImage(htm As String) As String
        Dim oldContent = htm
        Try
            If webrMail.Document IsNot Nothing Then
                htm = CStr(webrMail.Document.InvokeScript("emoconvertt2", New String() {htm}))
                If String.IsNullOrEmpty(htm) Then
                    htm = oldContent
                End If
            Else
                Console.WriteLine("Document is nothing")
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
        Return htm
    End Function
    ''' <summary>
    ''' Lays the form out as a read-only announcement and starts the optional auto-close countdown;
    ''' any exception is logged and leaves the layout as far as it got.
    ''' </summary>
    Private Sub AnnouncementReceived()
        Dim bIcon As Icon
        Try
            Dim html As String
            Try
                Call ChangeBGColorForAPI()
                ' With no message id, the selected user key stands in, so the collection key below
                ' is never just "A" plus nothing.
                If _messageId Is Nothing Then
                    _messageId = SelectedUserKey
                End If
                ' The "A" prefix separates announcement keys from other keys in the host; the
                ' ContainsKey check lets a repeated call on the same message skip a second Add.
                Key = "A" & _messageId
                CreatedDate = Now
                If Not _host.AnnouncementCollection.ContainsKey(Key) Then
                    _host.AnnouncementCollection.Add(Key, Me)
                End If

            Catch ex As Exception
                Call LogData(ex)
            End Try
            Call HidePanelHeader()
            pnlCompose.Visible = False
            pnlDisplay.Visible = True
            pnlTop.Height = GetPanelTopHeight(True)
            pnlCC.Visible = False
            lblReply.Visible = False
            pnlToolBar.Visible = False
            tsMailDisplay.Visible = False
            tsMailCompose.Visible = False
            chkAutoClose.Visible = False
            lblsec.Visible = False
            txtClose.Visible = False

            lblCc.Visible = False
            lblccSto.Visible = False
            lblSender.Visible = True
            lblSubjd.Visible = False
            pnlAnnline.Visible = True
            ' The subject label is hidden, so the sent-date label takes its place.
            lblSenton1.Location = lblSubjd.Location
            lblSender.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            lblSender.Text = _from
            lblSender.Tag = CStr(_uid)
            ' A sender with uid 0 whose name is the product name gets the built-in icon; everyone
            ' else gets a photo from the host, cropped to a circle.
            If _uid = 0 AndAlso _from = BELREDOR.Common.Modcommon.PRODUCT_NAME Then
                lblPhoto.Image = My.Resources.oum_36
            Else
                lblPhoto.Image = BELREDOR.Common.Modcommon.CropToCircle(_host.GetUsersPhoto(_uid, _from), 21)
            End If
            lblSenton1.Text = _receiveddate
            lblSenton1.TextAlign = System.Drawing.ContentAlignment.TopRight
            lblSenton1.Padding = New Padding(0, 2, 4, 0)
            lblDArrow.Padding = New Padding(0, 2, 2, 0)
            lblSend.Visible = False
            pnlFileReceived.Visible = False
            PnlccToUsers.Height = 0
            PnlToUsers.Height = 0
            pnlTop.Height = GetPanelTopHeight(True)
            If _currentUser Is Nothing Then
                _currentUser = GetCurrentUser()
            End If
            ' Only announcements the current user sent show the To row; _tousers is split on ";"
            ' and each part becomes a name label.
            If _currentUser.Name = _from Then
                PnlToUsers.Height = 30
                _isSentAnnouncement = True
                pnlTop.Height = GetPanelTopHeight(True)
                Dim ls = Split(_tousers, ";")
                Call AddMailInboxNameToFloatLayoutPanel(ls.ToList())
                Call RemoveSeparatorInLastControl()
            End If
            pnlCompose.Height = pnlTop.Height
            pnlDUsername.Height = 32
            pnlbt.Height = 0
            Tag = "A"
            If _fileattach Is Nothing Then
                _fileattach = String.Empty
            End If
            ' A null attachment string has already become empty, so this branch runs only when
            ' there is at least one non-blank name.
            If _fileattach.Trim <> "" Then
                _fileattach = ConvertHTMLToCharacter(_fileattach)
                pnlFileReceived.Height = 23
                pnlTop.Height = GetPanelTopHeight(True)
                pnlCompose.Height = pnlTop.Height
                _fileattach = MailActions.ConvertToReceivedFilesName(_messageId, _fileattach)
                Dim sNewFN As String, fpath As String, arrfn() As String
                ' Base folder is the app path when local storage is enabled, else the temp
                ' app-data path; received files sit under its "Received Files" folder.
                Dim OpenMessengerpath As String = IIf(ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL, OM_APP_PATH, TEMP_APPDATA_PATH)
                Dim spath As String = Path.Combine(OpenMessengerpath, "Received Files")
                Dim sb As New StringBuilder
                ' Adding a ";" when none is present gives Split a trailing empty entry, which the
                ' check below skips.
                If _fileattach.Contains(";") = False Then
                    _fileattach = _fileattach & ";"
                End If
                arrfn = _fileattach.Split(";"c)
                For index = 0 To UBound(arrfn)
                    If Not (arrfn(index).Equals("")) Then
                        sNewFN = Path.GetFileName(arrfn(index))
                        sb.Append(sNewFN).Append(";")
                        ' Path lookup order: the entry as given if it exists, else (local storage
                        ' only) a yyyyMM subfolder of the received date, else the flat "Received
                        ' Files" folder. For "a.pdf" not found in the dated folder, the flat path
                        ' is tried.
                        If (System.IO.File.Exists(arrfn(index))) Then
                            fpath = arrfn(index)
                        Else
                            If ENABLE_LOG_AND_FILE_STORAGE_IN_LOCAL = True Then
                                fpath = Path.Combine(spath, _receiveddate.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture), sNewFN)
                            Else
                                fpath = Path.Combine(spath, sNewFN)
                            End If
                        End If
                        If Not System.IO.File.Exists(fpath) Then
                            fpath = Path.Combine(spath, sNewFN)
                        End If
                        ' Reset per file so a missing file never reuses the previous file's icon.
                        bIcon = Nothing
                        If System.IO.File.Exists(fpath) Then
                            bIcon = System.Drawing.Icon.ExtractAssociatedIcon(fpath)
                        End If
                        ' exIcon holds only an icon extracted from disk, so the dispose below
                        ' never touches the shared resource icon used as a fallback.
                        Dim exIcon As Icon = bIcon
                        If bIcon Is Nothing Then
                            bIcon = My.Resources.mail_32_new
                        End If
                        ' The "icn" plus index key links each list item to its own image.
                        imlfiles.Images.Add("icn" & index, bIcon)
                        If exIcon IsNot Nothing Then
                            exIcon.Dispose()
                        End If
                        ' The shortened name is only the display text; the full name is the item
                        ' key and Name, and Tag holds the resolved path.
                        Dim fname As String = TrimFile(sNewFN)
                        Dim lst = lsvFiles.Items.Add(sNewFN, fname, "icn" & index)
                        lst.Tag = fpath
                        lst.Name = sNewFN
                        lsvFiles.Tag = spath
                    End If
                Next
                ' _fileattach is rewritten as bare file names, each followed by ";".
                If sb.Length > 0 Then
                    _fileattach = sb.ToString
                End If
                pnlTop.Height = GetPanelTopHeight(True)
                lsvFiles.Scrollable = True
                pnlFileReceived.Visible = True
                pnlFileReceived.Height = 30
                pnlTop.Height = GetPanelTopHeight(True)
                ' File panel heights: 30 by default, 50 when there are several items and a
                ' scrollbar shows, 80 when there are more than five and no scrollbar. The jump to
                ' ten means seven items with a scrollbar stay at 50.
                If lsvFiles.Items.Count > 1 Then
                    If IsVScrollVisible(lsvFiles.Handle) OrElse IsHScrollVisible(lsvFiles.Handle) Then
                        pnlFileReceived.Height = 50
                        pnlTop.Height = GetPanelTopHeight(True)
                        GoTo ten
                    End If

                End If
                If lsvFiles.Items.Count > 5 Then
                    pnlFileReceived.Height = 80
                    pnlTop.Height = GetPanelTopHeight(True)
                End If
            End If
ten:
            pnlCompose.Height = pnlTop.Height
            txtMail.Visible = False
            webrMail.Visible = True
            html = _rmsg
            ' CRLF becomes <br> first, then any lone CR left over is dropped.
            html = html.Replace(vbCrLf, "<br>")
            html = html.Replace(vbCr, "")
            html = HtmlHelper.ReplaceToPRE(html, _txtformat, Common.Func.IsRTL(html))
            html = HtmlHelper.ReplaceRegisteredSign(html)
            ' API notifications use ConvertUrl; other messages use ConvertUrlsToLinks.
            If _isApiNotify Then
                html = Pathing.ConvertUrl(html)
            Else
                html = Pathing.ConvertUrlsToLinks(html)
            End If
            html = Pathing.ConvertLocalPath(html)
            html = ReplaceEmojiSymbolToImage(html)
            ' The body is wrapped in a container div styled with _txtformat before the height is
            ' set from it.
            webrMail.Document.Body.InnerHtml = "<div id='container' style='" & _txtformat & "'>" & html & "</div><br />"
            SetBodyHeight()
            If _host.GetDefaultView Then
                If _host.GetGroupAnnouncement Then
                    MinimumSize = New Size(MinimumSize.Width, 150)
                End If
            End If
            ' This form is already in the collection, so the count includes it; with a count of 2,
            ' 2 + 1 is odd and the background turns gray, giving alternating colors.
            If (_host.AnnouncementCollection.Count + 1) Mod 2 <> 0 Then
                If _defaultView Then
                    ChangeBackgroundforAnnouncement(System.Drawing.ColorTranslator.FromHtml("#f7f7f7"))
                Else
                    colorchange = True
                End If
            End If
            ' _cclose is the auto-close delay in seconds; CInt throws on non-numeric text, which
            ' the outer handler logs.
            If _cclose <> "" Then
                pnlToolBar.Visible = True
                Me.tsMailDisplay.Visible = True
                Me.tbrPause.Visible = True
                Me.tbrlbltmr.Visible = True

                Me.pnlTop.Height = Me.pnlTop.Height + 10
                Dim sec As Integer = CInt(_cclose)
                ' Over 60 seconds the value is split into hours, minutes and seconds: 3725 gives
                ' 62 minutes and 5 seconds, then 1 hour and 2 minutes. At 60 or less one extra
                ' second is added, so 30 becomes 31.
                If sec > 60 Then
                    _seconds = sec
                    _minutes = _seconds \ 60
                    _seconds = _seconds - (_minutes * 60)
                    _hours = _minutes \ 60
                    _minutes = _minutes - (_hours * 60)
                Else
                    _hours = 0
                    _minutes = 0
                    _seconds = Val(sec) + 1
                End If
                ' The stop time is Now plus the hours, minutes and seconds, added in that order,
                ' before the timer is enabled.
                _stoptime = Now
                _stoptime = DateAdd("h", _hours, _stoptime)
                _stoptime = DateAdd("n", _minutes, _stoptime)
                _stoptime = DateAdd("s", _seconds, _stoptime)
                tmraClose.Enabled = True
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes pnlTop.Height as photo panel plus To height plus CC height (only when CC has
    ''' labels) plus file panel height (only when files exist), with layout suspended during the
    ''' change.
    ''' </summary>
    Private Sub AdjustMailSpace()
        Try
            SuspendLayout()

            ' A single file needs no scrolling, so scrolling is turned off for it.
            If lsvFiles.Items.Count = 1 Then
                lsvFiles.Scrollable = False
            End If
            If FLPanelUsers.AutoScroll = False Then
                FLPanelUsers.AutoScroll = True
            End If
            If FLPanelCCUsers.AutoScroll = False Then
                FLPanelCCUsers.AutoScroll = True
            End If

            SetToUserHeight()
            SetCCUserHeight()
            Dim htto As Integer = GetToMailUsersHide()
            Dim httoc As Integer = pnlphotocenter.Height + htto
            If FLPanelCCUsers.Controls.Count > 0 Then
                httoc += PnlccToUsers.Height
            End If
            If lsvFiles.Items.Count > 0 Then
                httoc += pnlFileReceived.Height
                ' For a mail not yet sent the file panel grows by 10 and the top total by 7 more;
                ' the panel grows again on each such call.
                If _mailsent = False Then
                    pnlFileReceived.Height = pnlFileReceived.Height + 10
                    httoc += 7
                End If
            End If

            ' The height is assigned only when it differs, which avoids a needless resize.
            If pnlTop.Height <> httoc Then
                pnlTop.Height = httoc
            End If

            ResumeLayout()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the To and CC rows to a fixed height of 30 with scrolling off, and builds pnlTop.Height
    ''' from the photo panel, the To row, the CC row only when CC has labels, and the file panel
    ''' only when files exist.
    ''' </summary>
    Private Sub ResetToCCHeight()
        Try
            FLPanelUsers.AutoScroll = False
            FLPanelCCUsers.AutoScroll = False
            Dim httoc As Integer
            Dim hei As Integer = 30
            PnlToUsers.Height = hei
            PnlccToUsers.Height = hei
            httoc = pnlphotocenter.Height + hei
            If FLPanelCCUsers.Controls.Count > 0 Then
                httoc += hei
            End If
            If lsvFiles.Items.Count > 0 Then
                httoc += pnlFileReceived.Height
            End If

            pnlTop.Height = httoc
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The starting 30 is always replaced by the computed height.
    ''' </summary>
    Private Sub SetToUserHeight()
        Try
            Dim hei As Integer = 30
            hei = GetFlowLayoutPanelHeightTo(FLPanelUsers)
            PnlToUsers.Height = hei
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    Private Sub SetCCUserHeight()
        Try
            Dim hei As Integer = 30
            hei = GetFlowLayoutPanelHeightCC(FLPanelCCUsers)
            PnlccToUsers.Height = hei
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 32, or 74 once any label has wrapped below the first row (Top &gt; 0), because rVal
    ''' += rVal + 10 doubles the value and adds 10. Every control in the panel must be a Label,
    ''' since the loop casts each one.
    ''' </summary>
    Private Function GetFlowLayoutPanelHeightTo(flp As FlowLayoutPanel) As Integer
        Dim rVal As Integer = 32
        For Each item As Label In flp.Controls
            If (item.Top > 0) Then
                rVal += rVal + 10
                Exit For
            End If
        Next
        Return rVal
    End Function
    ''' <summary>
    ''' Same rule as the To version with a base of 30, so a wrapped CC list gives 70.
    ''' </summary>
    Private Function GetFlowLayoutPanelHeightCC(flp As FlowLayoutPanel) As Integer
        Dim rVal As Integer = 30
        For Each item As Label In flp.Controls
            If (item.Top > 0) Then
                rVal += rVal + 10
                Exit For
            End If
        Next
        Return rVal
    End Function
    Private Function GetToMailUsersHide() As Integer
        Return GetFlowLayoutPanelHeightTo(FLPanelUsers)
    End Function
    ''' <summary>
    ''' Adds up the heights of the visible compose panels into pnlCompose.Height; isnew counts the
    ''' To, CC and subject panels even while they are hidden. A zero-height attachment panel counts
    ''' as 60 when the file list shows a scrollbar, else 30. After a logged exception the function
    ''' returns 0.
    ''' </summary>
    Public Function GetComposeHeight(Optional isnew As Boolean = False) As Integer
        Try
            If pnlto.Visible OrElse isnew Then
                Me.pnlCompose.Height = pnlto.Height
            End If
            If pnlCC.Visible OrElse isnew Then
                Me.pnlCompose.Height = Me.pnlCompose.Height + pnlCC.Height
            End If
            If Me.pnlSubject.Visible OrElse isnew Then
                Me.pnlCompose.Height = Me.pnlCompose.Height + pnlSubject.Height
            End If
            If Me.pnlAttach.Visible Then
                If Me.pnlAttach.Height > 0 Then
                    Me.pnlCompose.Height = Me.pnlCompose.Height + pnlAttach.Height
                Else
                    If IsHScrollVisible(Me.lsvFiles.Handle) OrElse IsVScrollVisible(Me.lsvFiles.Handle) Then
                        Me.pnlCompose.Height = Me.pnlCompose.Height + 60
                    Else
                        Me.pnlCompose.Height = Me.pnlCompose.Height + 30
                    End If
                End If
            End If
            Return Me.pnlCompose.Height
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds To labels in this order: user names, then group names, then entries of usersList,
    ''' each kept only when its id or text is not found in _tusers as ";value;". Users with an empty
    ''' name are skipped.
    ''' </summary>
    Private Sub AddMailInboxNameToFloatLayoutPanel(usersList As List(Of String))
        Try

            Dim lstUser As New List(Of String)
            Dim lstGroup As New List(Of String)
            Dim lstMulipleName As New List(Of String)
            Dim tmpUsers As String = _tusers
            Dim lstUserInfo = GetUserList()
            Dim grpInfo = GetGroupList
            ' The leading ";" lets the first entry match; _tusers of "5;7;" becomes ";5;7;", so
            ' both ";5;" and ";7;" are found, while an entry with no trailing ";" is never
            ' matched.
            If tmpUsers.StartsWith(";") = False Then
                tmpUsers = ";" & tmpUsers
            End If
            lstUser = lstUserInfo.Where(Function(u) tmpUsers.Contains(";" & u.UserId & ";") = False AndAlso u.Name <> "").Select(Function(u) u.Name).ToList()
            lstGroup = grpInfo.Where(Function(u) tmpUsers.Contains(";" & u.groupId & ";") = False).Select(Function(u) u.Groupname).ToList()
            lstMulipleName = usersList.Where(Function(u) tmpUsers.Contains(";" & u & ";") = False).Select(Function(u) u).ToList()
            FLPanelUsers.Controls.AddRange(lstUser.Select(Function(name) GetUserLabel(name, Color.Black)).ToArray())
            FLPanelUsers.Controls.AddRange(lstGroup.Select(Function(name) GetUserLabel(name, Color.Black)).ToArray())
            FLPanelUsers.Controls.AddRange(lstMulipleName.Select(Function(name) GetUserLabel(name, Color.Black)).ToArray())

        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' usersList.Contains compares whole entries, so a user or group is kept only when some entry
    ''' is exactly ";id;". Group labels are added before user labels.
    ''' </summary>
    Private Sub AddMailInboxNameToCCFloatLayoutPanel(usersList As List(Of String))
        Try
            Dim lstUser As New List(Of String)
            Dim lstGroup As New List(Of String)
            Dim lstUserInfo = GetUserList()
            Dim grpInfo = GetGroupList
            lstUser = lstUserInfo.Where(Function(u) usersList.Contains(";" & u.UserId & ";")).Select(Function(u) u.Name).ToList()
            lstGroup = grpInfo.Where(Function(u) usersList.Contains(";" & u.groupId & ";")).Select(Function(u) u.Groupname).ToList()
            FLPanelCCUsers.Controls.AddRange(lstGroup.Select(Function(name) GetUserLabel(name, Color.Black)).ToArray())
            FLPanelCCUsers.Controls.AddRange(lstUser.Select(Function(name) GetUserLabel(name, Color.Black)).ToArray())

        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Blank input adds nothing. A numeric entry adds a label showing the id text itself, but only
    ''' if a user with that id exists. A name adds a label only if the user exists and their id is
    ''' not in _tusers.
    ''' </summary>
    Private Sub AddMailInboxNameToListView(st As String)
        Try
            Dim strCheck = st.Trim
            If String.IsNullOrEmpty(strCheck) Then
                Exit Sub
            End If
            Dim objUser As UserInfo
            If IsNumeric(strCheck) Then
                objUser = Nothing
                objUser = GetUser(CInt(strCheck))
                If objUser IsNot Nothing Then
                    FLPanelUsers.Controls.Add(GetUserLabel(strCheck, Color.Black))
                End If
            Else
                objUser = GetUserByName(strCheck)
                Dim tmpStr As String = _tusers
                If tmpStr.StartsWith(";") = False Then
                    tmpStr = ";" & tmpStr
                End If
                If objUser IsNot Nothing AndAlso tmpStr.Contains(";" & objUser.UserId & ";") = False Then
                    FLPanelUsers.Controls.Add(GetUserLabel(strCheck, Color.Black))
                End If
            End If

        Catch ex As Exception
            Call LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' The entry must be a numeric user id; any other text makes CInt throw, and the exception is
    ''' only logged. The label shows the user's name.
    ''' </summary>
    Private Sub AddMailInboxNameCCListView(st As String)
        Try
            If String.IsNullOrEmpty(st.Trim) Then
                Exit Sub
            End If
            Dim objUser As UserInfo
            objUser = GetUser(CInt(st))
            If objUser IsNot Nothing Then
                FLPanelCCUsers.Controls.Add(GetUserLabel(objUser.Name, Color.Black))
            End If

        Catch ex As Exception
            Call LogData(ex)
        End Try

    End Sub
End Class
