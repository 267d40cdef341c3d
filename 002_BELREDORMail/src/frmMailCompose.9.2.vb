' Manages the recipient and attachment parts of a compose form. It paints name cells with a status
' or group icon and filters a suggestion grid as the user types in a To or CC box. It turns picks
' from a user-selection window, a department menu or an all-users item into recipient boxes in the
' To or CC flow panel. The field _clickcc decides which list a pick goes to, and the handlers
' share the Mailusers collection, the EditMail flag and the single fSelectUsers window. Layout
' helpers recompute the top panel height from the To, CC, subject and attachment panels whenever
' recipients or attachments change.
Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Paints one suggestion-grid cell by hand: an icon first, then the text, both centred
    ''' vertically in the cell. Group rows get a 14-pixel icon at X+2 with text at X+18; other rows
    ''' put text at X+16. For example, a 20-pixel-high cell gives the group icon a top of Y +
    ''' (20-14)\2 = Y+3.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            ' Image and group flag always come from column 0 of the row, whichever column is being
            ' painted. If that cell is not of this cell type, the cast throws and the paint ends
            ' in the log.
            Dim cell As BELREDOR.Common.PlainTextAndImageCell = dgv(0, e.RowIndex)
            Using fnt As New Font("Segoe UI", 9, FontStyle.Regular)
            ' If the cell has no value, ToString throws here and nothing more is drawn for the
            ' cell.
            Dim s As String = dgv(e.ColumnIndex, e.RowIndex).Value.ToString()
            Dim img As Image = cell.Image

            Dim textX As Integer
            If cell.IsGroup Then
                Dim imgSize As Integer = 14
                textX = e.CellBounds.X + 18
                ' Math.Max pins the icon to the cell top when the cell is shorter than the icon,
                ' so it never starts above the cell.
                Dim imageTop As Integer = e.CellBounds.Y + Math.Max(0, (e.CellBounds.Height - imgSize) \ 2)
                e.Graphics.DrawImage(img, e.CellBounds.X + 2, imageTop, imgSize, imgSize)
            Else
                textX = e.CellBounds.X + 16
                ' An image exactly 5 pixels wide is drawn at its own size at X+5. Any other image
                ' is scaled to 8x8 at X+3, and no image means only text is drawn.
                If img IsNot Nothing AndAlso img.Width = 5 Then
                    Dim imageTop As Integer = e.CellBounds.Y + Math.Max(0, (e.CellBounds.Height - img.Height) \ 2)
                    e.Graphics.DrawImageUnscaled(img, e.CellBounds.X + 5, imageTop)
                ElseIf img IsNot Nothing Then
                    Dim smallSize As Integer = 8
                    Dim imageTop As Integer = e.CellBounds.Y + Math.Max(0, (e.CellBounds.Height - smallSize) \ 2)
                    e.Graphics.DrawImage(img, e.CellBounds.X + 3, imageTop, smallSize, smallSize)
                End If
            End If

            ' Text is measured with the same font it is drawn with, so the centring uses the real
            ' rendered height.
            Dim textHeight As Integer = TextRenderer.MeasureText(s, fnt).Height
            Dim textY As Integer = e.CellBounds.Y + Math.Max(0, (e.CellBounds.Height - textHeight) \ 2)

            Dim textLocation As New Point(textX, textY)
            Dim textColor As Color = If(dgv(e.ColumnIndex, e.RowIndex).Selected, Color.White, Color.Black)
            TextRenderer.DrawText(e.Graphics, s, fnt, textLocation, textColor)
            End Using
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the suggestion list for a recipient box from only the text after its last semicolon,
    ''' so "Ann;bo" searches for "bo". It fills dgvUsers with up to 50 matches from _Emails and
    ''' places the grid under the box being typed in.
    ''' </summary>
    Private Sub TtextChanged(ByVal txtb As BELREDOR.Common.FlatTextBox)
        Try
            Dim cnt As Integer = 0
            Dim sval As String = Trim(txtb.TBox.Text)
            If sval.IndexOf(";") > -1 Then
                Dim ln As Int16 = sval.LastIndexOf(";")
                sval = Trim(sval.Substring(ln + 1))
            End If
            ' An empty search term (for example text ending in ";") clears and hides the grid
            ' instead of listing every name.
            If String.IsNullOrEmpty(sval) Then
                dgvUsers.Rows.Clear()
                dgvUsers.Visible = False
                Return
            End If
            ' Without columns no row can be added, so nothing further is done.
            If dgvUsers.ColumnCount = 0 Then Return
            ' A name matches when one of its words starts with the typed text: typing "ann" looks
            ' for " ANN" in " " and the upper-cased name.
            Dim compval As String = " " & UCase(sval)
            ' Sorting by Rank before Take means the 50 highest-ranked matches are kept, not the
            ' first 50 found.
            Dim eusers = (From email As MailUser In _Emails Where (" " & UCase(email.name)).Contains(compval) Select email Order By email.Rank Descending).Take(50)

#Region "Display Email addresses"

            ' Turning off the new-row placeholder before Clear makes RowCount 0, so cnt starts at
            ' 0 and stays equal to the index of each added row.
            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            cnt = dgvUsers.RowCount
            For Each email As MailUser In eusers
                Dim mmValue As String() = {email.name}
                dgvUsers.Rows.Add(mmValue)
                Dim fnt As New Font("Segoe UI", 11, FontStyle.Regular)
                dgvUsers.Rows(cnt).Height = 20
                dgvUsers(Col.TextBefore, cnt).ReadOnly = True
                dgvUsers(Col.TextBefore, cnt).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers(Col.TextBefore, cnt).Style.Font = fnt
                ' A nonzero userid marks a person row tagged with that id. Its icon follows the
                ' user's status: "F" shows offline, an empty status shows online, "mobile" uses
                ' the host's image, and any other value shows idle.
                If email.userid <> 0 Then
                    dgvUsers(Col.TextBefore, cnt).Tag = email.userid
                    ' This is one user lookup per matched row, so up to 50 lookups per keystroke.
                    Dim userDet As BELREDOR.User.UserInfo = BELREDOR.User.UserServices.GetUser(email.userid)
                    If userDet.Status.Equals("F") Then
                        CType(dgvUsers(Col.TextBefore, cnt), BELREDOR.Common.PlainTextAndImageCell).Image = My.Resources.Resources.useroffline1
                    ElseIf userDet.Status.Equals("") Then
                        CType(dgvUsers(Col.TextBefore, cnt), BELREDOR.Common.PlainTextAndImageCell).Image = My.Resources.Resources.useronline1
                    ElseIf userDet.Status.Equals("mobile") Then
                        CType(dgvUsers(Col.TextBefore, cnt), BELREDOR.Common.PlainTextAndImageCell).Image = _host.GetMobileStatusImagePlugin
                    Else
                        CType(dgvUsers(Col.TextBefore, cnt), BELREDOR.Common.PlainTextAndImageCell).Image = My.Resources.Resources.useridle3
                    End If
                    CType(dgvUsers(Col.TextBefore, cnt), BELREDOR.Common.PlainTextAndImageCell).IsGroup = False
                Else
                    ' A zero userid marks a group row tagged with userskey. IsGroup makes
                    ' RenderCellText use the group icon layout.
                    dgvUsers(Col.TextBefore, cnt).Tag = email.userskey
                    CType(dgvUsers(Col.TextBefore, cnt), BELREDOR.Common.PlainTextAndImageCell).Image = My.Resources.Resources.gcc
                    CType(dgvUsers(Col.TextBefore, cnt), BELREDOR.Common.PlainTextAndImageCell).IsGroup = True
                End If
                cnt += 1
            Next
            If dgvUsers.RowCount > 0 Then
                dgvUsers.Visible = True
            Else
                dgvUsers.Visible = False
            End If
            ' Focus is a method call, so this also moves focus to the box. Because of AndAlso, it
            ' only runs when rows exist.
            If dgvUsers.RowCount > 0 AndAlso txtb.TBox.Focus Then
                Dim hght As Integer
                ' For the CC box, the grid goes below both the CC and To panels; for any other box
                ' it goes below the To panel.
                If txtb.Name.Equals("txtMailUserCC2") Then
                    hght = pnlCC.Size.Height + pnlto.Size.Height
                Else
                    hght = pnlto.Size.Height
                End If
                dgvUsers.Location = New Point(txtb.Parent.Parent.Location.X + txtb.Location.X, hght)
                ' Shifts the grid left so its right edge meets pnlCC's width. For example, X 400
                ' and width 250 against 576 gives 650 > 576, so X becomes 400 - 74 = 326.
                If dgvUsers.Location.X + dgvUsers.Size.Width > pnlCC.Size.Width Then
                    dgvUsers.Location = New Point(dgvUsers.Location.X - (dgvUsers.Location.X + dgvUsers.Size.Width - pnlCC.Size.Width), dgvUsers.Location.Y)
                End If
                ' Fewer than 5 rows gives 25 pixels per row (3 rows give 75); 5 or more rows cap
                ' the height at 110.
                If dgvUsers.RowCount < 5 Then
                    dgvUsers.Height = dgvUsers.RowCount * 25
                Else
                    dgvUsers.Height = 110
                End If
                ' _ctxt records which box the grid currently serves, and the first row starts
                ' selected.
                _ctxt = txtb
                dgvUsers(Col.TextBefore, 0).Selected = True
                dgvUsers.BringToFront()

            End If

#End Region


        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' With display False, adds the To, CC and subject panel heights in mail mode, or just To
    ''' otherwise, plus the attachment allowance. For example, 28+28+30 plus 30 gives 116. With
    ''' display True the result stays 0, and any error also returns 0.
    ''' </summary>
    Private Function GetPanelTopHeight(ByVal display As Boolean) As Integer
        Try
            Dim nHeight As Integer = 0
            If display Then
                If _isSentAnnouncement Then
                End If
            Else
                If IsMail() Then
                    nHeight = Math.Abs(pnlto.Height) + Math.Abs(pnlCC.Height) + Math.Abs(pnlSubject.Height)
                Else
                    nHeight = Math.Abs(pnlto.Height)
                End If
                nHeight += GetFileHeight()
            End If
            Return nHeight
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 with no attachments and 30 when every item sits on the first row. It returns 70 as
    ''' soon as any item's top is below 2 pixels, meaning the list has wrapped to another row.
    ''' </summary>
    Private Function GetFileHeight() As Integer
        Try
            Dim nFileHeight As Integer = 0
            If lsvAttach.Items.Count > 0 Then
                nFileHeight = 30
                For i As Int16 = 0 To lsvAttach.Items.Count - 1
                    If lsvAttach.Items(i).Bounds.Top > 2 Then
                        nFileHeight = 70
                        Exit For
                    End If
                Next
            End If
            Return nFileHeight
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Sizes the attachment panel and recomputes pnlTop through GetPanelTopHeight. Separate
    ''' branches cover default and non-default views and mail and non-mail modes. Most
    ''' recalculations run only while the attachment panel is under 66 and the To or CC panel is at
    ''' least 55 tall.
    ''' </summary>
    Private Sub Adjustfilespace()
        Try
            ' A single attachment always starts with a 30-pixel panel.
            If lsvAttach.Items.Count = 1 Then
                pnlAttach.Height = 30
            End If
            If Not _defaultView Then
                If IsMail() Then
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                        If pnlCC.Size.Height >= 55 AndAlso pnlAttach.Height < 66 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                    ' In mail mode, a collapsed attachment panel is reopened at 30 and the top
                    ' recomputed.
                    If pnlAttach.Height = 0 Then
                        pnlAttach.Height = 30
                        pnlTop.Height = GetPanelTopHeight(False)
                    End If
                Else
                    pnlTop.Height = GetPanelTopHeight(False)
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                End If
            Else
                If IsMail() Then
                    ' In the default mail view, the top is only recomputed when shorter than 134.
                    If pnlTop.Height < 134 Then pnlTop.Height = GetPanelTopHeight(False)
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                        If pnlCC.Size.Height >= 55 AndAlso pnlAttach.Height < 66 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                Else
                    ' In the default non-mail view, the attachment panel is always reset to 30
                    ' first.
                    pnlAttach.Height = 30
                    pnlTop.Height = GetPanelTopHeight(False)
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                End If
            End If
            ' A hidden attachment panel still triggers a recalculation of the top.
            If Not pnlAttach.Visible Then
                pnlTop.Height = GetPanelTopHeight(False)
            End If
            If lsvAttach.Items.Count > 1 Then
                If IsHScrollVisible(lsvAttach.Handle) OrElse IsVScrollVisible(lsvAttach.Handle) Then
                    ' Several attachments with a visible scrollbar get an 80-pixel panel. Since 80
                    ' is not under 66, the following under-66 checks are false, and only the
                    ' recalculations outside them take effect.
                    pnlAttach.Height = 80
                    If Not _defaultView Then
                        If IsMail() Then
                            ' Here the threshold is 140 rather than the 134 used above.
                            If pnlTop.Height < 140 Then pnlTop.Height = GetPanelTopHeight(False)
                            If pnlAttach.Height < 66 Then
                                If pnlto.Size.Height >= 55 Then
                                    pnlTop.Height = GetPanelTopHeight(False)
                                End If
                                If pnlCC.Size.Height >= 55 AndAlso pnlAttach.Height < 66 Then
                                    pnlTop.Height = GetPanelTopHeight(False)
                                End If
                            End If
                        Else
                            If pnlAttach.Height < 66 Then
                                If pnlto.Size.Height >= 55 Then
                                    pnlTop.Height = GetPanelTopHeight(False)
                                End If
                            End If
                        End If
                    Else
                        If IsMail() Then
                            pnlTop.Height = GetPanelTopHeight(False)
                            If pnlAttach.Height < 66 Then
                                If pnlto.Size.Height >= 55 Then
                                    pnlTop.Height = GetPanelTopHeight(False)
                                End If
                                If pnlCC.Size.Height >= 55 AndAlso pnlAttach.Height < 66 Then
                                    pnlTop.Height = GetPanelTopHeight(False)
                                End If
                            End If
                        Else
                            pnlTop.Height = GetPanelTopHeight(False)
                            If pnlAttach.Height < 66 Then
                                If pnlto.Size.Height >= 55 Then
                                    pnlTop.Height = GetPanelTopHeight(False)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ReplyAllUsers()
        Try
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub tbrReplyMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Reply passes replymail True, while forward passes False.
        ShowComposeMail(True, False)
    End Sub
    Public Function ReplaceEmojiSymbolTounicode(ByVal htm As String) As String
        Dim outputhtm As String = htm
        Try
            If String.IsNullOrEmpty(htm) Then

                htm = outputhtm
            End If
        Catch ex As Exception

        End Try
        Return htm
    End Function
    Public Function ReplaceEmojiImgToSymbol(ByVal htm As HtmlElement) As String
        Try
            Dim ele As HtmlElement = htm
            Dim html As String = htm.InnerHtml
            ' Each img element is replaced by its title between colons, so title "smile" becomes
            ' ":smile:". The content is set once, after the loop over its images.
            For Each imgstring As HtmlElement In ele.GetElementsByTagName("img")
                ' An image without a title becomes "::".
                Dim m_title As String = imgstring.GetAttribute("title")
                ' String.Replace swaps every copy of identical image markup at once, so later
                ' identical images find nothing left to replace.
                html = html.Replace(imgstring.OuterHtml, ":" & m_title & ":")
            Next
            htm.InnerHtml = html
            Return htm.InnerHtml
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
            ' On failure, returns whatever inner HTML the element holds at that point, or Nothing
            ' when no element was given.
            Return If(htm Is Nothing, Nothing, htm.InnerHtml)
        End Try
    End Function
    Private Sub ShowComposeMail(ByVal replymail As Boolean, Optional ByVal replyall As Boolean = False)
        Try
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Shortens a file name for display to 25 characters, or 12 when IsWindowsXPos, and appends
    ''' "...". For example, a 30-character name becomes its first 25 characters plus "...", 28 in
    ''' all. Shorter names come back unchanged, and an error returns the name as it stood.
    ''' </summary>
    Private Function TrimFile(ByVal fName As String) As String
        Try
            Dim nameLimit As Integer = 25
            If IsWindowsXPos Then
                nameLimit = 12
            End If
            Dim Tstr As String = fName
            If fName.Length > nameLimit Then
                Tstr = Mid(fName.ToString, 1, nameLimit)
                If Tstr <> fName Then
                    Tstr = String.Format("{0}...", Tstr)
                    fName = Tstr
                End If
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Return fName
    End Function
    Private Sub tbrForwardMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowComposeMail(False)
        ' Focus goes to the To entry box, and the caret of txtMailUsers moves to its start.
        txtMailUser2.Focus()
        txtMailUsers.SelectionStart = 0
    End Sub
    Private Sub OnClose(ByVal fUsers As BELREDOR.Common.SelectedUsersMaster)
        ' Clearing the reference makes the next menu click build a fresh selection window.
        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub
    ''' <summary>
    ''' Opens the user-selection window, seeded with the To text when _clickcc is 0 and with the CC
    ''' text otherwise. IsMaxUsers chooses which window class is built. While one window exists, it
    ''' is only shown again and its handlers are not re-added.
    ''' </summary>
    Private Sub mnuSelectUsers_Click(sender As System.Object, e As System.EventArgs) Handles mnuSelectUsers.Click
        If _clickcc = 0 Then
            Try
                If fSelectUsers Is Nothing Then
                    If _host.IsMaxUsers Then
                        fSelectUsers = New BELREDOR.Common.frmSelectUsersNew(txtMailUsers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline, False)
                    Else
                        fSelectUsers = New BELREDOR.Common.frmSelectUsers(txtMailUsers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline, False)
                    End If
                    AddHandler fSelectUsers.OnSelectedUsers, AddressOf OnSelectedUsers
                    AddHandler fSelectUsers.OnClose, AddressOf OnClose
                    fSelectUsers.Show()
                Else
                    fSelectUsers.Show()
                    fSelectUsers.BringToFront()
                End If
            Catch ex As Exception
                BELREDOR.Common.Func.LogData(ex)
            End Try
        Else
            Try
                If fSelectUsers Is Nothing Then
                    If _host.IsMaxUsers Then
                        fSelectUsers = New BELREDOR.Common.frmSelectUsersNew(txtCCusers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline, False)
                    Else
                        fSelectUsers = New BELREDOR.Common.frmSelectUsers(txtCCusers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline, False)
                    End If
                    AddHandler fSelectUsers.OnSelectedUsers, AddressOf OnSelectedUsers
                    AddHandler fSelectUsers.OnClose, AddressOf OnClose
                    fSelectUsers.Show()
                Else
                    fSelectUsers.Show()
                    fSelectUsers.BringToFront()
                End If
            Catch ex As Exception
                BELREDOR.Common.Func.LogData(ex)
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Replaces the whole To or CC recipient list, chosen by _clickcc, with the names picked in the
    ''' selection window. The keys go into the textbox Tag and the names into its Text, and one
    ''' recipient box is added per name.
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As BELREDOR.Common.SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Try
            Dim arrUser() As String
            Dim mailcc As Boolean = False
            EditMail = True
            ' Any all-users entry in Mailusers is dropped, since an explicit pick replaces it.
            If Mailusers.Contains(_allUsers(0)) Then Mailusers.Remove(_allUsers(0))
            If Mailusers.Contains(_allUsers(1)) Then Mailusers.Remove(_allUsers(1))
            Dim fmpnl As FlowLayoutPanel
            If _clickcc = 0 Then
                txtMailUsers.Tag = userKeys
                txtMailUsers.Text = displayNames
                fmpnl = FLPanelTo
            Else
                txtCCusers.Tag = userKeys
                txtCCusers.Text = displayNames
                fmpnl = FLPanelCC
                mailcc = True
            End If
            ' Split keeps empty pieces, so a trailing ";" sends an empty name to AddMailUserBox as
            ' well.
            arrUser = Split(displayNames, ";")
            ' Walking backwards keeps the indices still to visit valid while controls are removed.
            For mCounter As Integer = fmpnl.Controls.Count - 1 To 0 Step -1

                If TypeOf (fmpnl.Controls(mCounter)) Is BELREDOR.Mail.MailUsers Then
                    fmpnl.Controls.Remove(fmpnl.Controls(mCounter))
                End If
            Next
            Mailusers.Clear()
            ' With no keys picked, the method returns after focusing the box, and the selection
            ' window is left open rather than disposed as below.
            If userKeys.Equals("") Then
                If mailcc Then
                    txtMailUserCC2.Focus()
                Else
                    txtMailUser2.Focus()
                End If
                Return
            End If
            For mCounter As Integer = 0 To UBound(arrUser)
                AddMailUserBox(arrUser(mCounter), mailcc)
            Next mCounter
            If mailcc Then
                txtMailUserCC2.Focus()
            Else
                txtMailUser2.Focus()
            End If
            fSelectUsers.Dispose()
            fSelectUsers = Nothing
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Closes the first recipient box in the panel whose label exactly matches the menu text, using
    ''' a case-sensitive match, and stops there.
    ''' </summary>
    Private Sub RemoveDepartment(ByVal fpnl As FlowLayoutPanel, ByVal mnutext As String)
        Try
            Dim mcr As BELREDOR.Mail.MailUsers
            For mCounter As Integer = fpnl.Controls.Count - 1 To 0 Step -1
                If TypeOf (fpnl.Controls(mCounter)) Is BELREDOR.Mail.MailUsers Then
                    mcr = fpnl.Controls(mCounter)
                    If mcr.lblUserName.Text.Equals(mnutext) Then
                        mcr.CloseUser()
                        Exit For
                    End If
                End If
            Next mCounter
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Toggles a department from the menu. If its name appears between semicolons in the To text it
    ''' is removed from To, otherwise from CC. If it appears in neither, it is appended to the list
    ''' chosen by _clickcc and its menu item is checked.
    ''' </summary>
    Private Sub MyMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim gm As ToolStripMenuItem = sender
            Dim mailcc As Boolean = False
            ' The name needs a semicolon on each side, so "a;Sales;" matches Sales.
            If txtMailUsers.Text.Contains(";" & gm.Text & ";") Then
                RemoveDepartment(FLPanelTo, gm.Text)
            ElseIf txtCCusers.Text.Contains(";" & gm.Text & ";") Then
                RemoveDepartment(FLPanelCC, gm.Text)
            Else
                If _clickcc = 0 Then
                    ' A separator is added first if missing, so "Ann" becomes "Ann;" and then
                    ' "Ann;Sales;".
                    If Not Strings.Right(txtMailUsers.Text, 1).Equals(";") Then
                        txtMailUsers.Text = txtMailUsers.Text + ";"
                    End If
                    txtMailUsers.Text = txtMailUsers.Text & gm.Text & ";"
                    AddMailUserBox(gm.Text, mailcc)
                    txtMailUser2.Focus()
                Else
                    If Not Strings.Right(txtCCusers.Text, 1).Equals(";") Then
                        txtCCusers.Text = txtCCusers.Text + ";"
                    End If
                    mailcc = True
                    txtCCusers.Text = txtCCusers.Text & gm.Text & ";"
                    AddMailUserBox(gm.Text, mailcc)
                    txtMailUserCC2.Focus()
                End If
                gm.Checked = True
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub mnuAllusers_Click(sender As System.Object, e As System.EventArgs) Handles mnuAllusers.Click
        Try
            Dim gm As ToolStripMenuItem = sender
            AddAllUsers(gm.Text)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes every recipient box from the panel, walking backwards so removals don't skip
    ''' controls.
    ''' </summary>
    Private Sub RemoveAddedUsers(ByVal flp As FlowLayoutPanel)
        Try
            For mCounter As Integer = flp.Controls.Count - 1 To 0 Step -1
                If TypeOf (flp.Controls(mCounter)) Is BELREDOR.Mail.MailUsers Then

                    flp.Controls.Remove(flp.Controls(mCounter))
                End If
            Next mCounter
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Makes the all-users entry the only recipient. It is written into the box chosen by _clickcc,
    ''' the other box is emptied, boxes are cleared from both panels and one box is added. If the
    ''' chosen box already holds all users, it returns without changes.
    ''' </summary>
    Private Sub AddAllUsers(ByVal allUser As String)
        Try
            Dim mailcc As Boolean = False
            Dim flp As FlowLayoutPanel
            If _clickcc = 0 Then
                If IsContiainAllUsers(Me.txtMailUsers.Text) Then Return
                txtMailUsers.Text = allUser
                txtMailUsers.Tag = allUser
                txtMailUser2.Focus()
                flp = FLPanelTo
                Me.txtCCusers.Text = String.Empty
                Me.txtCCusers.Tag = String.Empty
            Else
                If IsContiainAllUsers(Me.txtCCusers.Text) Then Return
                mailcc = True
                txtCCusers.Text = allUser
                txtCCusers.Tag = allUser
                txtMailUserCC2.Focus()
                flp = FLPanelCC
                Me.txtMailUsers.Text = String.Empty
                Me.txtMailUsers.Tag = String.Empty
            End If
            RemoveAddedUsers(FLPanelTo)
            RemoveAddedUsers(FLPanelCC)
            Mailusers.Clear()
            EditMail = True
            AddMailUserBox(allUser, mailcc)
            ' For To, a panel with no scrollbar and at least 50 tall is shrunk to 28. If that
            ' brings a scrollbar back it becomes 55; otherwise the top is recomputed.
            If Not IsVScrollVisible(flp.Handle) AndAlso Not mailcc Then
                If pnlto.Size.Height >= 50 Then

                    pnlto.Size = New Size(576, 28)
                    If IsVScrollVisible(flp.Handle) Then
                        pnlto.Size = New Size(576, 55)
                    Else
                        pnlTop.Height = GetPanelTopHeight(False)
                    End If
                End If
            End If
            ' This is the same shrink-and-check step applied to the CC panel.
            If Not IsVScrollVisible(flp.Handle) Then
                If mailcc Then
                    If pnlCC.Size.Height >= 50 Then
                        pnlCC.Size = New System.Drawing.Size(576, 28)
                        If IsVScrollVisible(flp.Handle) Then
                            pnlCC.Size = New Size(576, 55)
                        Else
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If

                    End If
                End If
            End If
            ' Department ticks are cleared because the all-users entry replaced every department.
            UnCheckAllDepartments()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Function IsStringEqual(tagText As String, tagType As String) As Boolean
        ' The True argument makes the comparison ignore case, so "DIV" equals "div".
        Return String.Compare(tagText, tagType, True) = 0
    End Function
    Private Sub ExecuteCommandRange(ByVal range As mshtml.IHTMLTxtRange, ByVal command As String, ByVal data As Object)
        Try
            ' The command runs only on a non-null range, and only when it is both supported and
            ' enabled there. The False argument asks for no user interface.
            If Not range Is Nothing AndAlso range.queryCommandSupported(command) AndAlso range.queryCommandEnabled(command) Then
                'Execute the specified command on the specified caret position.
                range.execCommand(command, False, data)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub tbrAttach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrAttach.Click
        ' The attach button only forwards to AttachFile.
        AttachFile()
    End Sub
End Class
