' Turns the message shown in this detail form into an editable compose view for a reply,
' reply-all, forward or announcement forward. ShowComposeMail resets and resizes the panels, then
' fills the subject, recipient boxes and a plain-text body. The body is built from the sender,
' date, To/CC labels and the browser's body text, and the attachment list is copied from lsvFiles
' into lsvAttach with display names shortened by TrimFile. A single recipient-picker window is
' kept in fSelectUsers for both To and CC, chosen by _clickcc, and OnClose disposes and clears it
' so the next menu click builds a fresh one.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports System.Drawing
Imports BELREDOR.Common
Imports BELREDOR.User

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details



    ''' <summary>
    ''' replymail selects the reply path; otherwise the code forwards. replyall only matters when
    ''' replymail is True. An announcement takes its own path ahead of both. Any exception,
    ''' including a cast error from a recipient panel child that is not a Label, is logged and ends
    ''' the method, leaving the layout as far as it had got.
    ''' </summary>
    Private Sub ShowComposeMail(ByVal replymail As Boolean, Optional replyall As Boolean = False)
        Try
            Dim s As String = ""
            Dim cs As String = ""
            ' Clears the recipient Tag and collapses the To and CC panels to one 30-pixel row
            ' before any branch grows them again.
            Me.txtMailUsers.Tag = ""
            'showing the compose mail on the screem
            pnlbt.Visible = False
            pnlto.Size = New Size(576, 30)
            pnlCC.Size = New Size(576, 30)
            FLPanelCC.Controls.Clear()
            FLPanelTo.Controls.Clear()
            pnlToolBar.Visible = True
            pnlAttach.Visible = False
            pnlTop.Visible = False
            tsMailCompose.Visible = True
            pnlCompose.Visible = True

            pnlTop.Height = GetPanelTopHeight(False)
            pnlCompose.Height = GetComposeHeight(False)

            lblSend.Visible = True

            webrMail.Visible = False
            txtMail.Visible = True

            tbrPresetMsg.Visible = False

            ' Loads an empty page with the reading font and margins when the browser has no
            ' document yet; every branch below reads webrMail.Document.Body.InnerText.
            If webrMail.Document Is Nothing Then

                webrMail.DocumentText = "<html><body style=""margin-top: 3px; line-height: 12pt; word-wrap: break-word;overflow: auto;FONT-FAMILY: Segoe UI;font-size:10pt;p {line-height: 2pt;}""></body></html>"

            End If
            ' An announcement is forwarded with the auto-close controls and preset-message toolbar
            ' shown, and the plain txtMailUser2 box becomes the only To entry.
            If IsAnnouncement() Then
                pnlTop.Height = GetPanelTopHeight(False)
                pnlCompose.Height = GetComposeHeight(False)
                tmraClose.Enabled = False
                pnlbt.Visible = True
                pnlAutoClose.Visible = True
                pnlbt.Height = 30
                chkAutoClose.Visible = True
                tbrPresetMsg.Visible = True
                txtClose.Visible = True
                lblsec.Visible = True

                ' Adds txtMailUser2 only when the To panel is empty, so repeated calls do not
                ' insert it twice.
                If Me.FLPanelTo.Controls.Count = 0 Then
                    Me.FLPanelTo.Controls.Add(txtMailUser2)
                End If

                If _defaultView Then
                    pnlto.Size = New Size(415, 31)
                    txtMailUser2.Size = New Size(150, 24)
                    chkAutoClose.Size = New Size(206, 30)
                    pnlbt.Height = 40
                Else
                    chkAutoClose.Size = New Size(206, 30)
                End If

                Adjustfilespace()
                pnlCompose.Height = pnlTop.Height

                ' Five leading blank lines leave room to type above the forwarded header block.
                Dim sb As New StringBuilder
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append(vbCrLf)
                sb.Append("-----" & ChangeLanguageForText("Forward Message Details") & "-----" & vbCrLf)
                sb.Append(ChangeLanguageForText("Sent By:") & " " & lblSender.Text & vbCrLf)
                ' Builds a semicolon list with no duplicates. The check wraps both sides in
                ' semicolons so "ann" is not taken as a match inside "joann". For labels "a", "b",
                ' "a", s becomes "a;b;" and the header line reads "To: a;b".
                If (Me.FLPanelUsers.Controls.Count > 0) Then
                    For Each ctrl As Label In Me.FLPanelUsers.Controls
                        If Not (";" & s).Contains(";" & ctrl.Text & ";") Then
                            s = s & ctrl.Text & ";"
                        End If
                    Next
                    ' s is never empty here, because the first label is always appended, so
                    ' dropping the last character is always possible.
                    sb.Append(ChangeLanguageForText("To:") & " " & Mid(s, 1, s.Length - 1) & vbCrLf)
                End If
                If (Me.FLPanelCCUsers.Controls.Count > 0) Then
                    For Each ctrl As Label In Me.FLPanelCCUsers.Controls
                        If Not (";" & cs).Contains(";" & ctrl.Text & ";") Then
                            cs = cs & ctrl.Text & ";"
                        End If
                    Next
                    sb.Append(ChangeLanguageForText("CC:") & " " & Mid(cs, 1, cs.Length - 1) & vbCrLf)
                End If
                sb.Append(ChangeLanguageForText("Received Date:") & " " & lblSenton1.Text & vbCrLf)

                sb.Append(vbCrLf)

                sb.Append(webrMail.Document.Body.InnerText)

                txtMail.Text = RemoveHTMLTag(sb.ToString())
                Dim ficons As Icon = Nothing

                ' Attachments are copied only when the mail carries attachment text and the host
                ' does not block files.
                If Not _fileattach.Trim() = "" AndAlso _host.IsFileBlock() = False Then

                    imlfiles.Images.Clear()
                    lsvAttach.Items.Clear()

                    For Each item As ListViewItem In lsvFiles.Items

                        ' ficons is declared outside the loop, so a file that does not exist keeps
                        ' the icon left from the previous item. Only the first item falls back to
                        ' the built-in mail icon.
                        If IO.File.Exists(item.Tag) Then
                            ficons = Icon.ExtractAssociatedIcon(item.Tag)
                        End If

                        If ficons Is Nothing Then
                            ficons = My.Resources.mail_32_new
                        End If


                        imlfiles.Images.Add("icn" & lsvAttach.Items.Count, ficons)

                        Dim trimfname As String = TrimFile(item.Name)

                        Dim itemicn As ListViewItem = lsvAttach.Items.Add(trimfname, trimfname, "icn" & lsvAttach.Items.Count)
                        itemicn.Tag = item.Tag
                        itemicn.Name = item.Name

                    Next

                    ''Add for display Pnlattach
                    pnlAttach.Visible = True
                    pnlAttach.Height = 30
                    pnlTop.Height = GetPanelTopHeight(False)
                    pnlCompose.Height = GetComposeHeight(False)

                    ' With more than one attachment and a scrollbar showing on lsvFiles, the
                    ' attachment strip grows to 80 and the top panel is fixed at 75 so the extra
                    ' rows are visible.
                    If (lsvAttach.Items.Count > 1) Then
                        If IsHScrollVisible(lsvFiles.Handle) Or IsVScrollVisible(lsvFiles.Handle) Then
                            pnlAttach.Height = 80
                            pnlTop.Height = 75
                            pnlCompose.Height = GetComposeHeight(False)
                        End If
                    End If

                End If

                txtMailUsers.SelectionStart = 0
                txtMailUsers.SelectionLength = 0
                txtMailUser2.Focus()

            Else
                ' Adds one empty recipient box with False and one with True before any names are
                ' filled in. _replymail is set on the reply path and on both forward paths alike.
                Me.AddMailUserBox(String.Empty, False)
                Me.AddMailUserBox(String.Empty, True)
                _replymail = True

                If replymail Then
                    txtSubject.Text = String.Concat(ChangeLanguageForText("RE:"), " ", lblSubjd.Text)

                    ' Fetches the current user once and caches it for later calls.
                    If _currentUser Is Nothing Then
                        _currentUser = UserServices.GetCurrentUser()
                    End If
                    ' The sender goes into txtMailUsers text only when it is someone else, so
                    ' replying to your own mail does not seed the picker with yourself. The sender
                    ' box is still added in both cases.
                    If Not (lblSender.Text = _currentUser.Name) Then
                        txtMailUsers.Text = lblSender.Text & ";"
                    End If
                    Me.AddMailUserBox(lblSender.Text, False)
                    If replyall Then
                        ReplyAllUsers()
                    End If
                    ' When the To panel was grown to two rows but holds exactly two boxes and
                    ' shows no scrollbar, it is shrunk back to one row. If that brings up a
                    ' scrollbar, it is set to 55 instead; otherwise the top and compose heights
                    ' are recomputed.
                    If Not IsVScrollVisible((FLPanelTo.Handle)) Then
                        If Me.pnlto.Size.Height >= 50 AndAlso Me.FLPanelTo.Controls.Count = 2 Then
                            Me.pnlto.Size = New Size(576, 30)
                            If IsVScrollVisible((FLPanelTo.Handle)) Then
                                Me.pnlto.Size = New Size(576, 55)
                            Else
                                pnlTop.Height = GetPanelTopHeight(False)
                                pnlCompose.Height = pnlTop.Height
                            End If

                        End If
                    End If

                    Dim sb As New StringBuilder
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append("-----" & ChangeLanguageForText("Original Message Details") & "-----" & vbCrLf)
                    sb.Append(ChangeLanguageForText("Sent Date:") & " " & lblSenton1.Text & vbCrLf)

                    If Not String.IsNullOrEmpty(lblSender.Text) Then
                        sb.Append(ChangeLanguageForText("From:") & " " & lblSender.Text & vbCrLf)
                    End If
                    If (Me.FLPanelUsers.Controls.Count > 0) Then

                        ' Labels that already end in ";" are appended as they are, so no ";;"
                        ' appears in the list.
                        For Each ctrl As Label In Me.FLPanelUsers.Controls
                            If Not (";" & s).Contains(";" & ctrl.Text & ";") Then
                                If ctrl.Text.Trim.EndsWith(";") Then
                                    s = s & ctrl.Text
                                Else
                                    s = s & ctrl.Text & ";"
                                End If
                            End If
                        Next

                        ' Strips one leading and one trailing semicolon. For example, ";a;b;"
                        ' becomes "a;b;" and then "a;b". Each Mid call uses the length of the
                        ' string at that moment.
                        If s.Trim.StartsWith(";") Then
                            s = Mid(s.Trim, 2, s.Length)
                        End If
                        If s.Trim.EndsWith(";") Then
                            s = Mid(s.Trim, 1, s.Length - 1)
                        End If

                        sb.Append(ChangeLanguageForText("To:") & " " & s & vbCrLf)

                    End If
                    If (Me.FLPanelCCUsers.Controls.Count > 0) Then
                        For Each ctrl As Label In Me.FLPanelCCUsers.Controls
                            If Not (";" & cs).Contains(";" & ctrl.Text & ";") Then
                                If ctrl.Text.Trim.EndsWith(";") Then
                                    cs = cs & ctrl.Text
                                Else
                                    cs = cs & ctrl.Text & ";"
                                End If
                            End If
                        Next
                        If cs.Trim.StartsWith(";") Then
                            cs = Mid(cs.Trim, 2, cs.Length)
                        End If
                        If cs.Trim.EndsWith(";") Then
                            cs = Mid(cs.Trim, 1, cs.Length - 1)
                        End If
                        sb.Append(ChangeLanguageForText("CC:") & " " & cs & vbCrLf)
                    End If
                    sb.Append(ChangeLanguageForText("Subject:") & " " & lblSubjd.Text & vbCrLf)
                    sb.Append(vbCrLf)

                    sb.Append(webrMail.Document.Body.InnerText)

                    txtMail.Text = RemoveHTMLTag(sb.ToString)

                    pnlCompose.Height = pnlTop.Height

                    ' Puts the caret at position 0, above the blank lines, so the reply is typed
                    ' above the quoted original.
                    txtMail.SelectionStart = 0
                    txtMail.SelectionLength = 0
                    txtMail.Focus()

                ElseIf Not _fMail Is Nothing AndAlso _fMail.dgvMailInbox.Visible = True Then

                    txtSubject.Text = String.Concat(ChangeLanguageForText("FWD:"), " ", lblSubjd.Text)
                    Dim sb As New StringBuilder
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append("-----" & ChangeLanguageForText("Forward Message Details") & "-----" & vbCrLf)
                    sb.Append(ChangeLanguageForText("Sent By:") & " " & lblSender.Text & vbCrLf)
                    If (Me.FLPanelUsers.Controls.Count > 0) Then

                        For Each ctrl In Me.FLPanelUsers.Controls
                            If Not (";" & s).Contains(";" & ctrl.text & ";") Then
                                If ctrl.Text.Trim.EndsWith(";") Then
                                    s = s & ctrl.Text
                                Else
                                    s = s & ctrl.Text & ";"
                                End If
                            End If
                        Next

                        sb.Append(ChangeLanguageForText("To:") & " " & Mid(s, 1, s.Length - 1) & vbCrLf)
                    End If
                    If (Me.FLPanelCCUsers.Controls.Count > 0) Then
                        For Each ctrl In Me.FLPanelCCUsers.Controls
                            If Not (";" & cs).Contains(";" & ctrl.text & ";") Then
                                If ctrl.Text.Trim.EndsWith(";") Then
                                    cs = cs & ctrl.Text
                                Else
                                    cs = cs & ctrl.Text & ";"
                                End If
                            End If
                        Next
                        sb.Append(ChangeLanguageForText("CC:") & " " & Mid(cs, 1, cs.Length - 1) & vbCrLf)
                    End If
                    sb.Append(ChangeLanguageForText("Received Date:") & " " & lblSenton1.Text & vbCrLf)
                    sb.Append(vbCrLf)

                    sb.Append(webrMail.Document.Body.InnerText)

                    txtMail.Text = RemoveHTMLTag(sb.ToString)

                    Dim ficons As Icon

                    If lsvFiles.Items.Count > 0 AndAlso _host.IsFileBlock() = False Then
                        imlfiles.Images.Clear()
                        lsvAttach.Items.Clear()

                        For Each item As ListViewItem In lsvFiles.Items
                            ' Here ficons is set for every item, so each missing file gets the
                            ' default icon.
                            If IO.File.Exists(item.Tag) Then
                                ficons = Icon.ExtractAssociatedIcon(item.Tag)
                            Else
                                ficons = My.Resources.mail_32_new
                            End If
                            imlfiles.Images.Add("icn" & lsvAttach.Items.Count, ficons)

                            Dim trimfname As String = TrimFile(item.Name)

                            Dim itemicn As ListViewItem = lsvAttach.Items.Add(trimfname, trimfname, "icn" & lsvAttach.Items.Count)
                            itemicn.Tag = item.Tag
                            itemicn.Name = item.Name
                        Next
                        pnlAttach.Visible = True
                    End If
                    Adjustfilespace()
                    pnlCompose.Height = pnlTop.Height
                    ' Keeps the current width and resets only the height to one row.
                    pnlto.Size = New Size(pnlto.Width, 31)
                    txtMailUser2.Size = New Size(150, 24)

                    txtMailUsers.SelectionStart = 0
                    txtMailUsers.SelectionLength = 0
                    txtMailUser2.Focus()
                Else


                    ' The remaining forward case puts the sent date in the header and omits the
                    ' received date.
                    txtSubject.Text = String.Concat(ChangeLanguageForText("FWD:"), " ", lblSubjd.Text)

                    Dim sb As New StringBuilder
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append(vbCrLf)
                    sb.Append("-----" & ChangeLanguageForText("Forward Message Details") & "-----" & vbCrLf)
                    sb.Append(ChangeLanguageForText("Sent By:") & " " & lblSender.Text & vbCrLf)
                    sb.Append(ChangeLanguageForText("Sent Date:") & " " & lblSenton1.Text & vbCrLf)

                    '' Null Content Check....FWD
                    If (Me.FLPanelUsers.Controls.Count > 0) Then
                        For Each ctrl In Me.FLPanelUsers.Controls
                            If Not (";" & s).Contains(";" & ctrl.text & ";") Then

                                ' Labels holding only ";" are skipped, so s can end up empty.
                                If Not ctrl.text.Equals(";") Then
                                    If Not (Microsoft.VisualBasic.Right(ctrl.text, 1)).Equals(";") Then
                                        s = s & ctrl.text & ";"
                                    Else
                                        s = s & ctrl.text
                                    End If
                                End If


                            End If
                        Next

                        ' Math.Max keeps the Mid length from going negative when s is empty. With
                        ' only a ";" label, the line is just "To: " rather than an exception.
                        sb.Append(ChangeLanguageForText("To:") & " " & Mid(s, 1, Math.Max(s.Length - 1, 0)) & vbCrLf)
                    End If
                    If (Me.FLPanelCCUsers.Controls.Count > 0) Then
                        For Each ctrl As Label In Me.FLPanelCCUsers.Controls
                            If Not (";" & cs).Contains(";" & ctrl.Text & ";") Then
                                If Not ctrl.Text.Equals(";") Then
                                    If Not (Microsoft.VisualBasic.Right(ctrl.Text, 1)).Equals(";") Then
                                        cs = cs & ctrl.Text & ";"
                                    Else
                                        cs = cs & ctrl.Text
                                    End If
                                End If
                            End If
                        Next

                        sb.Append(ChangeLanguageForText("CC:") & " " & Mid(cs, 1, Math.Max(cs.Length - 1, 0)) & vbCrLf)
                    End If

                    sb.Append(vbCrLf)
                    sb.Append(webrMail.Document.Body.InnerText)

                    txtMail.Text = RemoveHTMLTag(sb.ToString)

                    Dim ficons As Icon = Nothing

                    If lsvFiles.Items.Count > 0 AndAlso _host.IsFileBlock() = False Then
                        imlfiles.Images.Clear()
                        lsvAttach.Items.Clear()

                        For Each item As ListViewItem In lsvFiles.Items
                            ' Path.Combine with one argument returns that path unchanged, so this
                            ' checks item.Tag itself.
                            If IO.File.Exists(IO.Path.Combine(item.Tag)) Then
                                ficons = Icon.ExtractAssociatedIcon(item.Tag)
                            End If

                            If ficons Is Nothing Then
                                ficons = My.Resources.mail_32_new
                            End If

                            imlfiles.Images.Add("icn" & lsvAttach.Items.Count, ficons)

                            Dim trimfname As String = TrimFile(item.Name)

                            Dim itemicn As ListViewItem = lsvAttach.Items.Add(trimfname, trimfname, "icn" & lsvAttach.Items.Count)
                            itemicn.Tag = item.Tag
                            itemicn.Name = item.Name
                        Next
                        pnlAttach.Visible = True
                    End If

                    Adjustfilespace()
                    pnlCompose.Height = pnlTop.Height
                    pnlto.Size = New Size(pnlto.Width, 31)
                    txtMailUser2.Size = New Size(150, 24)

                    txtMailUsers.SelectionStart = 0
                    txtMailUsers.SelectionLength = 0
                    txtMailUser2.Focus()

                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shortens a file name for the attachment list to 25 characters, or 12 when IsWindowsXPos is
    ''' set, and adds "...". A 30-character name becomes its first 25 characters plus "...". Names
    ''' at or under the limit, and any input that raises an exception, are returned unchanged.
    ''' </summary>
    Private Function TrimFile(ByVal fName As String) As String

        Try

            Dim len As Integer = 25

            If IsWindowsXPos Then
                len = 12
            End If

            Dim output As String = fName

            If fName.Length > len Then
                output = Mid(fName.ToString, 1, len)

                If Not output = fName Then
                    output = String.Format("{0}...", output)
                    fName = output
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

        Return fName

    End Function

    ''' <summary>
    ''' Passing False with no announcement leads to one of the forward paths. Focus and caret are
    ''' then reset after the compose view is built.
    ''' </summary>
    Private Sub tbrForwardMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ShowComposeMail(False)
        txtMailUser2.Focus()
        txtMailUsers.SelectionStart = 0

    End Sub

    ''' <summary>
    ''' Disposes the picker and clears the field, so mnuSelectUsers_Click creates a new one instead
    ''' of showing a disposed form.
    ''' </summary>
    Private Sub OnClose(ByVal fUsers As BELREDOR.Common.SelectedUsersMaster)
        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub
    ''' <summary>
    ''' _clickcc of 0 opens the picker seeded with the To text, and any other value seeds it with
    ''' the CC text. When the host reports IsMaxUsers, the larger picker class is used. Both picker
    ''' kinds report back through OnSelectedUsers and OnClose.
    ''' </summary>
    Private Sub mnuSelectUsers_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSelectUsers.Click
        If _clickcc = 0 Then
            Try

                ' Only one picker exists at a time. An open one is shown and brought forward as it
                ' is, keeping the list it was first seeded with, even if the user has switched
                ' between To and CC.
                If fSelectUsers Is Nothing Then
                    If _host.IsMaxUsers() Then
                        fSelectUsers = New Common.frmSelectUsersNew(txtMailUsers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
                    Else
                        fSelectUsers = New Common.frmSelectUsers(txtMailUsers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
                    End If

                    AddHandler fSelectUsers.OnSelectedUsers, AddressOf OnSelectedUsers
                    AddHandler fSelectUsers.OnClose, AddressOf OnClose
                    fSelectUsers.Show()
                Else
                    fSelectUsers.Show()
                    fSelectUsers.BringToFront()
                End If

            Catch ex As Exception
                LogData(ex)
            End Try
        Else
            Try

                If fSelectUsers Is Nothing Then
                    If _host.IsMaxUsers() Then
                        fSelectUsers = New Common.frmSelectUsersNew(txtCCusers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
                    Else
                        fSelectUsers = New Common.frmSelectUsers(txtCCusers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
                    End If

                    AddHandler fSelectUsers.OnSelectedUsers, AddressOf OnSelectedUsers
                    AddHandler fSelectUsers.OnClose, AddressOf OnClose
                    fSelectUsers.Show()
                Else
                    fSelectUsers.Show()
                    fSelectUsers.BringToFront()
                End If

            Catch ex As Exception
                LogData(ex)
            End Try
        End If
    End Sub


End Class
