' Drives the recipient and layout side of the mail compose form. As the user types in a recipient
' box, matching address-book entries fill the suggestion grid, which is placed under that box and
' drawn by its own cell painter. Picks from the selection window, a department menu or the
' all-users menu rewrite the To or CC box's Text and Tag and rebuild its flow panel of recipient
' chips. _clickcc chooses whether To or CC is the target, fSelectUsers holds at most one open
' selection window, and Mailusers is cleared whenever the chips are rebuilt. The top panel's
' height comes from GetPanelTopHeight, which reads the current panel heights, so those heights
' must be set before it is called.
Imports BELREDOR.OMDB.omdb
Imports System.IO
Imports System.Net.UdpClient
Imports BELREDOR.OMDB
Imports System.ComponentModel
Imports BELREDOR.Common
Imports System.Windows.Forms.VisualStyles
Imports NHunspell
Imports mshtml
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports BELREDOR.MailHtml
Imports BELREDOR.Avatar
Imports BELREDOR.Plugin
Imports System.Data.SqlClient
Imports BELREDOR.AXmpp

Partial Public Class frmMailCompose
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm

#Region "Declaretion"


#End Region


    ''' <summary>
    ''' Paints one row of the suggestion grid by hand: a group, presence or avatar image on the
    ''' left, then the text, both centred vertically in the cell. The font lives only for this paint
    ''' through Using, and any exception is logged, so that cell is left unpainted.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            ' The image and group flag always come from column 0, whatever column e.ColumnIndex
            ' names, while the text below comes from the painted column.
            Dim cell As PlainTextAndImageCell = DirectCast(dgv.Item(0, e.RowIndex), PlainTextAndImageCell)
            Using newFont As System.Drawing.Font = New System.Drawing.Font("Segoe UI", 9, System.Drawing.FontStyle.Regular)

            ' If the cell's Value is Nothing, ToString raises, the catch logs it, and nothing is
            ' drawn for this cell.
            Dim textValue As String = dgv.Item(e.ColumnIndex, e.RowIndex).Value.ToString()
            Dim imageValue As Image = cell.Image

            Dim imageLeft As Integer
            Dim imageTop As Integer
            Dim imageWidth As Integer
            Dim imageHeight As Integer
            Dim textLeft As Integer
            Dim textTop As Integer
            Dim textWidth As Integer
            Dim textHeight As Integer
            Dim textSize As Size
            Dim textLoction As System.Drawing.Point
            Dim textColor As System.Drawing.Color

            If cell.IsGroup Then
                ' Render group avatar image.
                imageWidth = 14
                ' The group icon is drawn 14 by 14 at X+2, so it ends at X+16 and the text starts
                ' at X+18, a 2 pixel gap.
                imageHeight = 14
                textLeft = e.CellBounds.X + 18
                ' Centring example: a cell 20 high and an image 14 high give (20-14)/2 = 3, so the
                ' image top is Y+3. Math.Max stops a cell shorter than the image from pushing it
                ' above the cell.
                imageTop = e.CellBounds.Y + Math.Max(0, CInt((e.CellBounds.Height - imageHeight) / 2))
                e.Graphics.DrawImage(imageValue, e.CellBounds.X + 2, imageTop, imageWidth, imageHeight)
            Else
                ' Non-group rows start their text 2 pixels further left than group rows, because
                ' their images are smaller.
                textLeft = e.CellBounds.X + 16
                ' An image exactly 5 pixels wide is drawn at its own size at X+5. Any other
                ' non-null image is scaled to 8 by 8 at X+3, and a null image draws nothing.
                If (Not imageValue Is Nothing AndAlso imageValue.Width = 5) Then
                    ' Render presence images.
                    imageTop = e.CellBounds.Y + Math.Max(0, CInt((e.CellBounds.Height - imageValue.Height) / 2))
                    e.Graphics.DrawImageUnscaled(imageValue, e.CellBounds.X + 5, imageTop)
                ElseIf (Not imageValue Is Nothing) Then
                    ' Render user avatar image.
                    imageWidth = 8
                    imageHeight = 8
                    imageTop = e.CellBounds.Y + Math.Max(0, CInt((e.CellBounds.Height - imageHeight) / 2))
                    e.Graphics.DrawImage(imageValue, e.CellBounds.X + 3, imageTop, imageWidth, imageHeight)
                End If
            End If

            ' The text height is measured with the same font that draws it, so the text is centred
            ' the same way as the image.
            textHeight = TextRenderer.MeasureText(textValue, newFont).Height
            textTop = e.CellBounds.Y + Math.Max(0, CInt((e.CellBounds.Height - textHeight) / 2))
            textLoction = New System.Drawing.Point(textLeft, textTop)

            ' Selected rows get white text and others black, so the text matches the selection
            ' state.
            textColor = If(dgv.Item(e.ColumnIndex, e.RowIndex).Selected, Color.White, Color.Black)
            TextRenderer.DrawText(e.Graphics, textValue, newFont, textLoction, textColor)
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' ----------------------------------------------------------------------------- 
    ''' <summary> 
    ''' kiemtra user khi soan tin,go cai ten nguoi nhan
    ''' </summary> 
    ''' <remarks> 
    ''' </remarks> 
    ''' ----------------------------------------------------------------------------- 
    Private Sub TtextChanged(ByVal txtb As FlatTextBox)
        ' Takes only the fragment after the last semicolon, searches _Emails for it, fills
        ' dgvUsers with up to 50 ranked matches, and shows the grid under the box being typed in.
        ' An empty fragment hides the grid.
        Try
            Dim i As Integer = 0

            Dim txt As String = Trim(txtb.TBox.Text)
            If txt.IndexOf(";") > -1 Then
                ' Example: "Anna; Bob; ca" has its last ';' before " ca", so the fragment becomes
                ' "ca" after Trim.
                Dim izzz As Int16 = txt.LastIndexOf(";")
                txt = Trim(txt.Substring(izzz + 1))
            End If


            ' Text ending in a separator, such as "Anna;", leaves an empty fragment, which clears
            ' and hides the suggestions.
            If String.IsNullOrEmpty(txt) Then
                dgvUsers.Rows.Clear()
                dgvUsers.Visible = False
                Exit Sub
            End If

            ' Rows can't be added before the grid has its column, so typing is ignored until then.
            If dgvUsers.ColumnCount = 0 Then Exit Sub


            ' "ca" is searched as " CA", so a match needs a space just before it in an entry's
            ' Search string.
            Dim u As String = " " & UCase(txt)


            ' The query is deferred and runs in the For Each below. Entries are sorted by Rank,
            ' highest first, and only the first 50 are kept.
            Dim styles_query = From c As MailUser In _Emails Where c.Search.Contains(u) Select c Order By c.Rank Descending Take 50

            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            ' After Clear the count is 0, so i is the index of the row each loop pass adds.
            i = dgvUsers.RowCount
            For Each c As MailUser In styles_query
                Dim row As String() = New String() {c.name}
                dgvUsers.Rows.Add(row)

                Dim newFont As System.Drawing.Font = New System.Drawing.Font("Segoe UI", 11, System.Drawing.FontStyle.Regular)

                dgvUsers.Rows(i).Height = 20
                dgvUsers(0, i).ReadOnly = True
                dgvUsers(0, i).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers(0, i).Style.Font = newFont

                ' userid is used directly as a condition. A value that converts to True marks a
                ' single user with a presence image. Otherwise the entry is a group, tagged with
                ' its userskey and shown with the group image.
                If (c.userid) Then
                    DirectCast(dgvUsers(0, i), PlainTextAndImageCell).Tag = c.userid

                    Dim u1 = BELREDOR.User.UserServices.GetUser(c.userid)
                    ' Status mapping: "F" gives the offline image, an empty string gives online,
                    ' "mobile" gives the host's mobile image, and any other value gives the idle
                    ' image.
                    If u1.Status.Equals("F") Then
                        DirectCast(dgvUsers(0, i), PlainTextAndImageCell).Image = My.Resources.useroffline1
                    ElseIf u1.Status.Equals("") Then
                        DirectCast(dgvUsers(0, i), PlainTextAndImageCell).Image = My.Resources.useronline1
                    ElseIf u1.Status.Equals("mobile") Then
                        DirectCast(dgvUsers(0, i), PlainTextAndImageCell).Image = _host.GetMobileStatusImagePlugin()

                    Else
                        DirectCast(dgvUsers(0, i), PlainTextAndImageCell).Image = My.Resources.useridle3
                    End If
                    DirectCast(dgvUsers(0, i), PlainTextAndImageCell).IsGroup = False
                Else
                    DirectCast(dgvUsers(0, i), PlainTextAndImageCell).Tag = c.userskey
                    DirectCast(dgvUsers(0, i), PlainTextAndImageCell).Image = My.Resources.gcc
                    DirectCast(dgvUsers(0, i), PlainTextAndImageCell).IsGroup = True
                End If
                i = i + 1
            Next

            If dgvUsers.RowCount > 0 Then
                dgvUsers.Visible = True
            Else
                dgvUsers.Visible = False
            End If
            ' Placement runs only when there are matches and Focus() reports that the box took
            ' focus.
            If dgvUsers.RowCount > 0 AndAlso txtb.TBox.Focus() Then
                Dim Top As Integer
                ' Suggestions for the CC box go below both the To and CC panels. All other boxes
                ' place them below the To panel.
                If txtb.Name.Equals("txtMailUserCC2") Then
                    Top = pnlCC.Size.Height + pnlto.Size.Height

                Else
                    Top = pnlto.Size.Height
                End If
                ' The X position adds the box's own X to its grandparent's X, so the grid lines up
                ' with the box in pnlCC's coordinates.
                dgvUsers.Location = New System.Drawing.Point(txtb.Parent.Parent.Location.X + txtb.Location.X, Top)

                If dgvUsers.Location.X + dgvUsers.Size.Width > pnlCC.Size.Width Then
                    ' Keeps the grid inside pnlCC's width. Example: X 500, width 200, panel 576
                    ' gives a shift of 124, so X becomes 376.
                    dgvUsers.Location = New System.Drawing.Point(dgvUsers.Location.X - (dgvUsers.Location.X + dgvUsers.Size.Width - pnlCC.Size.Width), dgvUsers.Location.Y)
                End If
                ' Fewer than 5 rows get 25 pixels each, so 3 rows give 75. Five or more rows are
                ' capped at 110 and scroll.
                If dgvUsers.RowCount < 5 Then
                    dgvUsers.Height = dgvUsers.RowCount * 25
                Else
                    dgvUsers.Height = 110
                End If
                ' Remembers which text box the shown suggestions belong to.
                _ctxt = txtb

                ' The first match starts selected.
                dgvUsers(0, 0).Selected = True
                dgvUsers.BringToFront()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' With display True the result is 0 on every path. With False, a mail form adds To, CC and
    ''' subject heights, other forms use the To height alone, and the attachment height from
    ''' GetFileHeight is added. Example: 28+28+28 plus one attachment row of 30 gives 114. After a
    ''' logged exception the function returns 0.
    ''' </summary>
    Private Function GetPanelTopHeight(ByVal display As Boolean) As Integer
        Try
            Dim IntTopHeight As Integer = 0
            If display Then
                If _isSentAnnouncement Then
                    IntTopHeight = 0
                End If
            Else
                If (IsMail()) Then
                    IntTopHeight = Math.Abs(pnlto.Height) + Math.Abs(pnlCC.Height) + Math.Abs(pnlSubject.Height)
                Else
                    IntTopHeight = Math.Abs(pnlto.Height)
                End If
                IntTopHeight += GetFileHeight()
            End If
            Return IntTopHeight
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Attachment strip height: 0 with no items, 30 while every item sits on the first row, and 70
    ''' once any item's top is below 2 pixels, meaning it has wrapped to a second row.
    ''' </summary>
    Private Function GetFileHeight() As Integer
        Try
            Dim height As Integer = 0
            If lsvAttach.Items.Count > 0 Then
                height = 30
                For i As Int16 = 0 To lsvAttach.Items.Count - 1
                    If lsvAttach.Items(i).Bounds.Top > 2 Then
                        height = 70
                        Exit For
                    End If
                Next
            End If
            Return height
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' ----------------------------------------------------------------------------- 
    ''' <summary> 
    ''' chinh vung attach file theo doi phu hop
    ''' </summary> 
    ''' <remarks> 
    ''' </remarks> 
    ''' ----------------------------------------------------------------------------- 
    Private Sub Adjustfilespace()
        ' Recomputes pnlTop after the attachment list changes. The branches depend on _defaultView
        ' and IsMail, using 55 as the height of an expanded recipient panel and 66 as the
        ' attachment height limit. The header is only recomputed in the listed cases, and every
        ' recompute goes through GetPanelTopHeight.
        Try
            If lsvAttach.Items.Count = 1 Then
                ' A single attachment always resets its panel to one row.
                pnlAttach.Height = 30
            End If
            ' In the non-default view on a mail form, pnlTop is recomputed only when To or CC is
            ' expanded, or when the attachment panel was collapsed to 0 and is reopened at 30.
            If _defaultView = False Then
                If (IsMail()) Then
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                        If pnlCC.Size.Height >= 55 AndAlso pnlAttach.Height < 66 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                    If pnlAttach.Height = 0 Then
                        pnlAttach.Height = 30
                        pnlTop.Height = GetPanelTopHeight(False)
                    End If
                Else
                    ' Forms that are not mail always recompute the header here.
                    pnlTop.Height = GetPanelTopHeight(False)
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                End If
            Else
                If (IsMail()) Then
                    ' In the default mail view, a header shorter than 134 is recomputed.
                    If pnlTop.Height < 134 Then
                        pnlTop.Height = GetPanelTopHeight(False)
                    End If
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                        If pnlCC.Size.Height >= 55 AndAlso pnlAttach.Height < 66 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                Else
                    ' Default non-mail view forces a one-row attachment panel first.
                    pnlAttach.Height = 30
                    pnlTop.Height = GetPanelTopHeight(False)
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                End If

            End If
            ' A hidden attachment panel still triggers a recompute, so the header follows the
            ' current panel heights.
            If pnlAttach.Visible = False Then
                pnlTop.Height = GetPanelTopHeight(False)
            End If
            If lsvAttach.Items.Count > 1 Then
                ' With two or more attachments and a scrollbar, the panel is set to 80. That makes
                ' every "< 66" test below false, so only the pnlTop < 140 check and the
                ' unconditional recomputes take effect.
                If IsHScrollVisible(lsvAttach.Handle) OrElse IsVScrollVisible(lsvAttach.Handle) Then
                    pnlAttach.Height = 80
                    If _defaultView = False Then
                        If (IsMail()) Then
                            If pnlTop.Height < 140 Then
                                pnlTop.Height = GetPanelTopHeight(False)
                            End If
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
                        If (IsMail()) Then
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
            LogData(ex)
        End Try
    End Sub

    Private Sub ReplyAllUsers()
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reply and forward share ShowComposeMail and differ only by the flag: True for reply, False
    ''' for forward.
    ''' </summary>
    Private Sub tbrReplyMail_Click(sender As Object, e As EventArgs)
        ShowComposeMail(True)
    End Sub

    Public Function ReplaceEmojiSymbolTounicode(ByVal htm As String) As String
        Dim html As String = htm
        Try

            If String.IsNullOrEmpty(htm) Then
                Return html
            End If

        Catch ex As Exception
        End Try
        Return htm
    End Function

    ''' <summary>
    ''' Changes the element in place, turning each emoji image into text, and returns its new
    ''' InnerHtml.
    ''' </summary>
    Public Function ReplaceEmojiImgToSymbol(ByVal htm As HtmlElement) As String
        Try
            Dim contents = htm
            Dim html As String = htm.InnerHtml
            For Each item As HtmlElement In contents.GetElementsByTagName("img")
                Dim title As String = item.GetAttribute("title")
                ' Each emoji image becomes its title wrapped in colons. For example, title "smile"
                ' gives ":smile:". The content is set once, after the loop over its images.
                html = html.Replace(item.OuterHtml, ":" & title & ":")
            Next
            htm.InnerHtml = html

            Return htm.InnerHtml
        Catch ex As Exception
            LogData(ex)
            ' The only write to the element is the InnerHtml assignment above, so a failure before
            ' it returns the untouched content.
            If htm IsNot Nothing Then Return htm.InnerHtml
        End Try
        ' Returns Nothing if no element was given.
        Return Nothing
    End Function


    Private Sub ShowComposeMail(ByVal replymail As Boolean, Optional ByVal replyall As Boolean = False)
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shortens a file name for display to 25 characters, or 12 on Windows XP, and appends "...".
    ''' Example: a 30-character name becomes its first 25 characters plus "...", 28 in all. Shorter
    ''' names come back unchanged, and after a logged exception the input is returned as is.
    ''' </summary>
    Private Function TrimFile(ByVal fName As String) As String
        Try
            Dim flsize As Integer = 25
            If IsWindowsXPos Then
                flsize = 12
            End If

            Dim strname As String = fName
            If fName.Length > flsize Then
                strname = Mid(fName.ToString, 1, flsize)
                If strname <> fName Then
                    strname = String.Format("{0}...", strname)
                    fName = strname
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return fName
    End Function

    Private Sub tbrForwardMail_Click(sender As Object, e As EventArgs)
        ShowComposeMail(False)
        ' The recipient entry box gets focus, and the To text's caret is placed at its start.
        txtMailUser2.Focus()
        txtMailUsers.SelectionStart = 0


    End Sub

    ''' <summary>
    ''' Disposes the selection window and clears the reference, so the next menu click builds a new
    ''' one.
    ''' </summary>
    Private Sub OnClose(ByVal fUsers As SelectedUsersMaster)
        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub
    ''' <summary>
    ''' Opens the user selection window for To when _clickcc is 0 and for CC otherwise. The window
    ''' is seeded with that box's current text. _host.IsMaxUsers chooses between the two window
    ''' types, and the handlers are attached once, at creation. An existing window is only shown
    ''' again, not reseeded, so switching targets keeps the earlier seed.
    ''' </summary>
    Private Sub mnuSelectUsers_Click(sender As Object, e As EventArgs)
        If _clickcc = 0 Then

            Try
                If fSelectUsers Is Nothing Then
                    If (_host.IsMaxUsers) Then
                        fSelectUsers = New frmSelectUsersNew(txtMailUsers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
                    Else
                        fSelectUsers = New frmSelectUsers(txtMailUsers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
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
                    If (_host.IsMaxUsers) Then
                        fSelectUsers = New frmSelectUsersNew(txtCCusers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
                    Else
                        fSelectUsers = New frmSelectUsers(txtCCusers.Text, _host.GetSortType(), _host.GetFilterUsersList(), _host.IsDisplayMobileStatusOnline(), False)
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




    ''' <summary>
    ''' Applies the selection window's result to the target box: keys go into Tag and names into
    ''' Text. Its chips are rebuilt, one per name.
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Dim str As String
        Dim fLPanel As FlowLayoutPanel


        Dim IsCC As Boolean = False
        Try
            EditMail = True
            ' Both all-users entries are dropped from Mailusers before the target box is
            ' rewritten.
            If Mailusers.Contains(_allUsers(0)) Then
                Mailusers.Remove(_allUsers(0))
            End If
            If Mailusers.Contains(_allUsers(1)) Then
                Mailusers.Remove(_allUsers(1))
            End If
            If _clickcc = 0 Then
                txtMailUsers.Tag = userKeys
                txtMailUsers.Text = displayNames
                fLPanel = FLPanelTo

            Else
                txtCCusers.Tag = userKeys
                txtCCusers.Text = displayNames
                fLPanel = FLPanelCC
                IsCC = True
            End If


            str = displayNames
            ' Split on ";" keeps empty pieces, so "A;B;" gives three entries, the last empty, and
            ' each goes to AddMailUserBox.
            Dim strAddedUsers() As String = Split(str, ";")
            ' Removal runs from the last index down, so removing a chip doesn't shift the ones not
            ' yet visited. Controls other than MailUsers stay.
            For index As Integer = fLPanel.Controls.Count - 1 To 0 Step -1
                If TypeOf (fLPanel.Controls(index)) Is MailUsers Then
                    fLPanel.Controls.Remove(fLPanel.Controls(index))
                End If
            Next

            Mailusers.Clear()
            If userKeys.Equals("") Then
                If IsCC = True Then
                    txtMailUserCC2.Focus()
                Else
                    txtMailUser2.Focus()
                End If

                ' An empty selection leaves early, skipping the dispose below, so the selection
                ' window stays open.
                Exit Try
            End If

            For j As Integer = 0 To UBound(strAddedUsers)
                AddMailUserBox(strAddedUsers(j), IsCC)
            Next

            If IsCC = True Then
                txtMailUserCC2.Focus()
            Else
                txtMailUser2.Focus()
            End If


            ' After a selection is applied, the window is disposed and the reference cleared, as
            ' OnClose does.
            fSelectUsers.Dispose()
            fSelectUsers = Nothing

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Closes the first chip, scanning from the end, whose label matches the menu text exactly and
    ''' case-sensitively, then stops.
    ''' </summary>
    Private Sub RemoveDepartment(ByVal fpnl As FlowLayoutPanel, ByVal mnutext As String)
        Try
            For index As Integer = fpnl.Controls.Count - 1 To 0 Step -1
                If TypeOf (fpnl.Controls(index)) Is MailUsers Then
                    Dim c As MailUsers = fpnl.Controls(index)
                    If c.lblUserName.Text.Equals(mnutext) Then
                        c.CloseUser()
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Toggles a department. If the name already appears between semicolons in To or CC, its chip
    ''' is removed there. Otherwise it is appended to the target box with a chip, and the menu item
    ''' is checked.
    ''' </summary>
    Private Sub MyMenuItems_Click(sender As Object, e As EventArgs)
        Try
            Dim toolmenu As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
            Dim IsCC As Boolean = False
            If txtMailUsers.Text.Contains(";" & toolmenu.Text & ";") Then
                RemoveDepartment(FLPanelTo, toolmenu.Text)
            ElseIf txtCCusers.Text.Contains(";" & toolmenu.Text & ";") Then
                RemoveDepartment(FLPanelCC, toolmenu.Text)
            Else

                If _clickcc = 0 Then

                    ' Adds a separator first. "Anna" plus "Sales" gives "Anna;Sales;", and an
                    ' empty box gives ";Sales;", which the presence test above finds on the next
                    ' click.
                    If Not Microsoft.VisualBasic.Right(txtMailUsers.Text, 1).Equals(";") Then
                        txtMailUsers.Text = txtMailUsers.Text & ";"
                    End If
                    txtMailUsers.Text = txtMailUsers.Text & toolmenu.Text & ";"

                    AddMailUserBox(toolmenu.Text, IsCC)
                    txtMailUser2.Focus()

                Else
                    If Not Microsoft.VisualBasic.Right(txtCCusers.Text, 1).Equals(";") Then
                        txtCCusers.Text = txtCCusers.Text & ";"
                    End If
                    IsCC = True
                    txtCCusers.Text = txtCCusers.Text & toolmenu.Text & ";"

                    AddMailUserBox(toolmenu.Text, IsCC)
                    txtMailUserCC2.Focus()
                End If
                toolmenu.Checked = True
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The clicked item's own text is the all-users label that gets applied.
    ''' </summary>
    Private Sub mnuAllusers_Click(sender As Object, e As EventArgs)
        Try

            AddAllUsers(CType(sender, ToolStripMenuItem).Text)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every recipient chip from the panel, going backwards so indices stay valid.
    ''' </summary>
    Private Sub RemoveAddedUsers(ByVal flp As FlowLayoutPanel)
        Try

            For Index As Integer = flp.Controls.Count - 1 To 0 Step -1
                If TypeOf (flp.Controls(Index)) Is MailUsers Then
                    flp.Controls.Remove(flp.Controls(Index))
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the all-users label the only recipient. It sets the target box's Text and Tag, empties
    ''' the other box, removes chips from both panels, and adds one chip. The recipient panel then
    ''' shrinks back to one row if it fits, and departments are unchecked. Nothing changes if the
    ''' target already holds all users.
    ''' </summary>
    Private Sub AddAllUsers(ByVal allUser As String)
        Try
            Dim IsCC As Boolean = False
            Dim flp As FlowLayoutPanel
            If _clickcc = 0 Then
                If IsContiainAllUsers(txtMailUsers.Text) Then
                    Exit Try
                Else
                    txtMailUsers.Text = allUser
                    txtMailUsers.Tag = allUser
                    txtMailUser2.Focus()
                    flp = FLPanelTo
                    txtCCusers.Text = String.Empty
                    txtCCusers.Tag = String.Empty


                End If
            Else
                If IsContiainAllUsers(txtCCusers.Text) Then
                    Exit Try
                Else
                    IsCC = True
                    txtCCusers.Text = allUser
                    txtCCusers.Tag = allUser
                    txtMailUserCC2.Focus()
                    flp = FLPanelCC
                    txtMailUsers.Text = String.Empty
                    txtMailUsers.Tag = String.Empty
                End If
            End If

            RemoveAddedUsers(FLPanelTo)
            RemoveAddedUsers(FLPanelCC)
            Mailusers.Clear()
            EditMail = True


            AddMailUserBox(allUser, IsCC)
            ' flp is always set here, because both branches that reach this point assign it.
            If Not IsVScrollVisible(flp.Handle) AndAlso IsCC = False Then

                If pnlto.Size.Height >= 50 Then
                    ' An expanded To panel, 50 or more high, is tried at 28. If the chips then
                    ' need a scrollbar it goes back to 55, otherwise the header is recomputed.
                    pnlto.Size = New Size(576, 28)
                    If IsVScrollVisible(flp.Handle) Then
                        pnlto.Size = New Size(576, 55)
                    Else
                        pnlTop.Height = GetPanelTopHeight(False)
                    End If
                End If

            End If
            If Not IsVScrollVisible(flp.Handle) Then
                If IsCC Then

                    ' The same one-row shrink is applied to the CC panel when CC is the target.
                    If pnlCC.Size.Height >= 50 Then
                        pnlCC.Size = New Size(576, 28)
                        If IsVScrollVisible(flp.Handle) Then
                            pnlCC.Size = New Size(576, 55)
                        Else
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If

                End If
            End If

            UnCheckAllDepartments()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Case-insensitive comparison. Two Nothing values compare as equal, following String.Compare.
    ''' </summary>
    Private Function IsStringEqual(ByVal tagText As String, ByVal tagType As String) As Boolean
        Dim str As Integer = String.Compare(tagText, tagType, True)
        If str <> 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs an MSHTML editing command on the range only when the range exists and the command is
    ''' both supported and enabled. The False argument asks for no user interface.
    ''' </summary>
    Private Sub ExecuteCommandRange(ByVal range As mshtml.IHTMLTxtRange, ByVal command As String, ByVal data As Object)

        Try
            If (Not range Is Nothing) Then
                If (range.queryCommandSupported(command) AndAlso range.queryCommandEnabled(command)) Then
                    range.execCommand(command, False, data)
                End If

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The toolbar's attach button goes straight to AttachFile.
    ''' </summary>
    Private Sub tbrAttach_Click(sender As Object, e As EventArgs)
        AttachFile()
    End Sub
End Class
