' Manages the recipient area and file list of a mail display form. Names from a menu, a selection
' dialog or reply-all become MailUsers chips in the To or CC flow panel, placed ahead of that
' panel's text box. The keyed Mailusers collection blocks duplicate chips, and chosen addresses
' move from the _Emails autocomplete list into _removeEmails. After recipients or files change,
' pnlTop and pnlFileReceived are resized from the panel heights and file icon bounds. The form
' also converts emoji through page script, paints grid cells, runs a close countdown with pause
' and resume, and saves the message as RTF.
#Region "Imports"
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Drawing.Printing
Imports mshtml
Imports System.Data.SqlClient
Imports System.Windows.Forms.HtmlDocument
Imports BELREDOR.Common.Modcomfunctions
Imports BELREDOR.Common.Modcommon
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports BELREDOR.User
Imports BELREDOR.Common

#End Region

Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details

#Region "Methods"

    ''' <summary>
    ''' Adds one recipient chip to the To panel, or to the CC panel when cc is True. If the name is
    ''' the current user's, it is blanked, so only the panel's text box is re-added and no chip
    ''' appears. The first FlatTextBox in the panel is taken out and put back after the new chip, so
    ''' the typing box always stays last.
    ''' </summary>
    Private Sub AddMailUserBox(ByVal username As String, ByVal cc As Boolean)
        Try

            If _currentUser IsNot Nothing AndAlso username.Trim.Equals(_currentUser.Name) Then username = String.Empty

            ' Mailusers is keyed by name, so a name already shown in either panel is ignored. An
            ' empty name left by the current-user check passes unless an empty key was stored
            ' earlier.
            If Mailusers.Contains(username) Then Exit Sub

            Dim fpnl As FlowLayoutPanel = Nothing
            If cc Then
                fpnl = FLPanelCCUsers
            Else
                fpnl = FLPanelUsers
            End If
            Dim txtb As FlatTextBox = Nothing
            For Each ctl As Control In fpnl.Controls
                If TypeOf ctl Is FlatTextBox Then
                    txtb = ctl
                    Exit For
                End If
            Next ctl
            If txtb IsNot Nothing Then
                ' The box is given its normal width before it is removed, so a width shrunk for an
                ' earlier chip does not carry over.
                txtb.Size = New Size(150, 22)
                fpnl.Controls.Remove(txtb)
            End If
            If Not String.IsNullOrEmpty(username) Then

                Dim ctluser As MailUsers = New MailUsers(username, cc)
                AddHandler ctluser.RemoveUser, AddressOf OnUserRemoved
                ctluser.Dock = DockStyle.None
                fpnl.Controls.Add(ctluser)
                If txtb IsNot Nothing Then fpnl.Controls.Add(txtb)
                ' Once a name has a chip, its MailUser entry moves from _Emails to _removeEmails,
                ' so the autocomplete in TtextChanged stops offering it.
                Mailusers.Add(username, username)
                Dim user As MailUser = _Emails.Find(Function(c) c.userid = FindUserIdFromUsers(username))
                If user IsNot Nothing Then
                    _removeEmails.Add(user)
                End If
                _Emails.RemoveAll(Function(c) c.userid = FindUserIdFromUsers(username))
                For Each ctl As Control In fpnl.Controls
                    If TypeOf ctl Is FlatTextBox Then
                        ctl.Size = New Size(100, 24)
                        ' The box fills the rest of the row. For example, a panel 400 wide with
                        ' the box at Left 10 and a chip 120 wide gives 400 - (10 + 120 + 20) =
                        ' 250. A result under 50, such as 200 - (60 + 100 + 20) = 20, falls back
                        ' to 100 by 24.
                        ctl.Width = fpnl.Width - (ctl.Left + ctluser.Size.Width + 20)
                        If ctl.Width < 50 Then
                            ctl.Size = New Size(100, 24)
                        End If
                        Exit For
                    End If
                Next

            Else
                If txtb IsNot Nothing Then fpnl.Controls.Add(txtb)
            End If
            ' pnlTop is recomputed after the panel's contents change. With False, the height comes
            ' from GetFileHeight, not from summing the panels.
            pnlTop.Height = GetPanelTopHeight(False)
            pnlTop.Height = GetPanelTopHeight(False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ChangeUsersInTextbox(ByVal username As String, ByVal cc As Boolean)
        Try
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a trailing semicolon if one is missing, then clears the box, so the box always ends up
    ''' empty and focused.
    ''' </summary>
    Private Sub Users_click(ByVal txtb As FlatTextBox)
        Try
            With txtb.TBox
                If Not Microsoft.VisualBasic.Right(.Text, 1).Equals(";") Then
                    .Text &= ";"
                End If
            End With
            txtb.TBox.Clear()
            txtb.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Paints a grid cell using the image of the PlainTextAndImageCell in column 0 of the same row.
    ''' Group rows get a 14 by 14 icon with text at x+18. Other rows get text at x+16 and an icon
    ''' that is drawn unscaled when it is 5 pixels wide, and squeezed to 8 by 8 otherwise.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            Dim s As Integer = e.FormattedValue.ToString.Length
            Dim p As Point = New Point(e.CellBounds.X + 10, e.CellBounds.Y + 3)
            Using myfont As New Font("Segoe UI", 9, FontStyle.Regular)
            If CType(dgv(0, e.RowIndex), Common.PlainTextAndImageCell).IsGroup Then
                p = New Point(e.CellBounds.X + 18, e.CellBounds.Y + 3)
                e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), Common.PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 3, 14, 14)
            Else
                p = New Point(e.CellBounds.X + 16, e.CellBounds.Y + 3)
                If CType(dgv(0, e.RowIndex), Common.PlainTextAndImageCell).Image.Width = 5 Then
                    e.Graphics.DrawImageUnscaled(CType(dgv(0, e.RowIndex), Common.PlainTextAndImageCell).Image, e.CellBounds.X + 5, e.CellBounds.Y + 6)
                Else
                    e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), Common.PlainTextAndImageCell).Image, e.CellBounds.X + 3, e.CellBounds.Y + 6, 8, 8)
                End If
            End If

            ' Selected cells use white text so it stays readable on the selection colour. Others
            ' use black.
            If dgv.Item(e.ColumnIndex, e.RowIndex).Selected Then
                TextRenderer.DrawText(e.Graphics, dgv.Item(e.ColumnIndex, e.RowIndex).Value.ToString(), myfont, p, Color.White)
            Else
                TextRenderer.DrawText(e.Graphics, dgv.Item(e.ColumnIndex, e.RowIndex).Value.ToString(), myfont, p, Color.Black)
            End If
            End Using
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the text after the last semicolon is searched, so names already entered earlier in the
    ''' box are ignored. For example, "Ann; bo" searches for "bo".
    ''' </summary>
    Private Sub TtextChanged(ByVal txtb As FlatTextBox)
        Try
            Dim i As Integer = 0
            Dim lastIndex As Short
            Dim username As String = Trim((txtb.TBox.Text))

            If username.IndexOf(";") > -1 Then
                lastIndex = username.LastIndexOf(";")
                username = Trim(username.Substring(lastIndex + 1))
            End If

            If String.IsNullOrEmpty(username) Then
                Exit Sub
            End If
            ' Upper-casing both sides makes the match case-insensitive. For example, " BO" matches
            ' "Bob Smith" and "Jim Bond" but not "Abbot".
            Dim strkey As String = " " & UCase(username)

            ' The leading space in strkey means a name matches where the typed text starts a word
            ' in it; a space is put before each name so a match at its very start is found too.
            ' Only the 50 highest-ranked matches are kept.
            Dim mails = (From m As MailUser In _Emails Where (" " & m.name.ToUpper).Contains(strkey)).Select(Function(c) c).OrderByDescending(Function(c) c.Rank).Take(50)


            For Each mail As MailUser In mails

                Dim cells As String() = New String() {mail.name}


                Dim f As Font = New Font("Segoe UI", 11, FontStyle.Regular)
                ' The user lookup runs only for entries with a non-zero userid.
                If mail.userid <> 0 Then
                    Dim userinfo As User.UserInfo = UserServices.GetUser(mail.userid)
                    If Not userinfo.Status.Equals("F") AndAlso Not userinfo.Status.Equals("") AndAlso userinfo.Status.Equals("mobile") Then

                    End If
                End If
                f.Dispose()
                i += 1
            Next
            ' Records the box that was typed into last, as _ctxt.
            _ctxt = txtb
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With display True, the height is the sum of the photo, line and header panels. The
    ''' recipients panel is added if it is visible, the files panel if it has items, and the
    ''' lblAnnouncementTo label if it is in pnlDCenter. With False, IsMail runs and its result is
    ''' dropped, and the height is GetFileHeight's value. After a logged exception the Integer
    ''' default, 0, is returned.
    ''' </summary>
    Private Function GetPanelTopHeight(ByVal display As Boolean) As Integer
        Try
            Dim PanelHeight As Integer = 0
            If display Then
                PanelHeight = pnlphotocenter.Height + pnlAnnline.Height + pnlHeaderTop.Height
                If PnlccToUsers.Visible Then
                    PanelHeight += PnlccToUsers.Height
                End If

                ' Include the Files panel when it is visible with at least one entry
                If pnlFileReceived.Height > 0 AndAlso lsvFiles.Items.Count >= 1 Then
                    PanelHeight += pnlFileReceived.Height
                End If
                For Each ctl As Control In pnlDCenter.Controls
                    If ctl.Name = "lblAnnouncementTo" Then
                        PanelHeight += ctl.Height
                        Exit For
                    End If
                Next
            Else
                IsMail()
                PanelHeight += GetFileHeight()
            End If
            Return PanelHeight

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Counts visual rows in lsvFiles by grouping item tops that lie within 4 pixels of a top
    ''' already seen. For example, tops 2, 4, 40, 42 and 80 give three rows: 2, 40 and 80. After a
    ''' logged exception it answers 1.
    ''' </summary>
    Private Function GetFileRowCount() As Integer
        Try
            Dim mcount As Integer = lsvFiles.Items.Count
            If mcount = 0 Then Return 0
            Dim uniqueTops As New List(Of Integer)()
            For Each item As ListViewItem In lsvFiles.Items
                Dim itemTop As Integer = item.Bounds.Top
                Dim alreadyExists As Boolean = False
                For Each existingTop As Integer In uniqueTops
                    If Math.Abs(existingTop - itemTop) <= 4 Then
                        alreadyExists = True
                        Exit For
                    End If
                Next

                If Not alreadyExists Then
                    uniqueTops.Add(itemTop)
                End If
            Next

            ' Each item adds at most one top and the first item always adds one, so with any items
            ' the count lies between 1 and mcount.
            If uniqueTops.Count >= 1 AndAlso uniqueTops.Count <= mcount Then
                Return uniqueTops.Count
            End If
            If mcount > 4 Then
                Return 3
            End If
            If mcount > 1 Then
                Return 2
            End If

            Return 1

        Catch ex As Exception
            LogData(ex)
            Return 1
        End Try
    End Function
    ''' <summary>
    ''' Sizes pnlFileReceived to fit the file icons and shows it; with no files it hides it at
    ''' height 0. The row count comes from GetFileRowCount, and the icon span comes from the top and
    ''' bottom of all items that have a height.
    ''' </summary>
    Private Sub ResizeFileReceivedPanel()
        Try
            ' Nothing to resize if the list or control isn't present
            If lsvFiles Is Nothing OrElse lsvFiles.Items.Count = 0 Then
                pnlFileReceived.Visible = False
                pnlFileReceived.Height = 0
                Exit Sub
            End If

            pnlFileReceived.Visible = True

            Dim totalIcons As Integer = GetFileRowCount()
            Dim minIconTop As Integer, maxIconBottom As Integer
            Dim availableHeight As Integer = 0
            minIconTop = Integer.MaxValue
            maxIconBottom = 0
            For Each icon As ListViewItem In lsvFiles.Items
                If icon.Bounds.Height > 0 Then
                    minIconTop = Math.Min(minIconTop, icon.Bounds.Top)
                    maxIconBottom = Math.Max(maxIconBottom, icon.Bounds.Bottom)
                End If
            Next

            If maxIconBottom > 0 AndAlso minIconTop < Integer.MaxValue Then
                availableHeight = maxIconBottom - minIconTop
            End If

            Dim iconHeight As Integer = 28  ' Default assumption

            If availableHeight > 0 AndAlso totalIcons > 0 Then
                ' Row height is the span divided by the rows, rounded up, and never less than 28.
                ' For example, a span of 90 over 3 rows gives 30.
                iconHeight = Math.Max(28, CInt(Math.Ceiling(availableHeight / totalIcons)))
            End If

            ' More than five rows switches the list to scrolling, with the content height capped
            ' at five rows. For example, 28 * 5 = 140.
            Dim needsScrolling As Boolean = totalIcons > 5
            ' Ensure non-zero panel whenever files exist. This avoids rare cases where
            ' icon bounds resolve to 0 and the panel excludes the ListView entirely.
            Dim desiredContentHeight As Integer
            If Not needsScrolling Then
                ' With measured bounds, the height is the lowest icon bottom plus the top margin
                ' (at least 2) plus 2, and at least 23. For example, top 4 and bottom 60 give 66.
                If maxIconBottom > 0 Then
                    Dim topMargin As Integer = If(minIconTop < Integer.MaxValue, minIconTop, 2)
                    Dim minTopMargin As Integer = Math.Max(2, topMargin)
                    Dim bottomGuard As Integer = Math.Max(maxIconBottom + minTopMargin + 2, 23)
                    desiredContentHeight = bottomGuard
                Else

                    ' Fallbacks that guarantee a reasonable size before measurements are ready
                    If totalIcons <= 1 Then
                        ' The 42 here is the fixed fallback height for one row when no icon bounds
                        ' are available yet.
                        desiredContentHeight = Math.Max(42, 23)
                    Else
                        desiredContentHeight = Math.Max(iconHeight * totalIcons + 6, 23)
                    End If
                End If
            Else
                desiredContentHeight = Math.Max(iconHeight * 5, 23)
            End If

            ' Both scroll switches follow the same five-row rule, so the list scrolls only when
            ' the panel is capped.
            lsvFiles.Scrollable = needsScrolling
            lsvFiles.AllowVerticalScroll = needsScrolling

            Dim audioHeight As Integer = If(pnlLineFiles IsNot Nothing AndAlso pnlLineFiles.Visible, pnlLineFiles.Height, 0)
            Dim playerHeight As Integer = If(pnlPlayingRow IsNot Nothing AndAlso pnlPlayingRow.Visible, pnlPlayingRow.Height, 0)
            ' Add a small margin plus the heights of the audio and player rows
            pnlFileReceived.Height = CInt(desiredContentHeight + 6 + audioHeight + playerHeight)

            pnlSFiles.Padding = New Padding(0, 3, 0, 3)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Function GetFileHeight() As Integer
        Try
            Dim FileheightCount As Integer = 0
            Return FileheightCount
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Reflows pnlTop after the file area changes. _defaultView and IsMail only decide how many
    ''' times GetPanelTopHeight(False) is applied, because the unconditional set in the middle means
    ''' the final height is always that value.
    ''' </summary>
    Private Sub Adjustfilespace()
        Try

            If Not _defaultView Then
                If IsMail() Then
                    pnlTop.Height = GetPanelTopHeight(False)
                Else
                    pnlTop.Height = GetPanelTopHeight(False)
                End If

            Else
                If IsMail() Then
                    If pnlTop.Height < 134 Then
                        pnlTop.Height = GetPanelTopHeight(False)
                    End If
                Else
                    pnlTop.Height = GetPanelTopHeight(False)
                End If
            End If

            pnlTop.Height = GetPanelTopHeight(False)

            If Not _defaultView Then
                If IsMail() AndAlso pnlTop.Height < 140 Then
                    pnlTop.Height = GetPanelTopHeight(False)
                End If
            Else
                If IsMail() Then
                    pnlTop.Height = GetPanelTopHeight(False)
                Else
                    pnlTop.Height = GetPanelTopHeight(False)
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the Label controls of the To and CC panels into recipient chips in the matching panel,
    ''' skipping the current user. _currentUser is read directly here, so if it is Nothing the
    ''' exception is caught and logged.
    ''' </summary>
    Private Sub ReplyAllUsers()
        Try
            If FLPanelUsers.Controls.Count > 0 Then
                ' Only the Label controls in the panel are read, from a copy of the list, since
                ' adding a user changes the panel's controls.
                For Each ctl As Label In FLPanelUsers.Controls.OfType(Of Label)().ToList()

                    If Not ctl.Text.Equals(_currentUser.Name) Then
                        ' A trailing semicolon is dropped from the label itself, so the chip name
                        ' matches the name stored in Mailusers.
                        If ctl.Text.Trim.EndsWith(";") Then
                            ctl.Text = Mid(ctl.Text, 1, ctl.Text.Length - 1)
                        End If
                        AddMailUserBox(ctl.Text, False)
                    End If
                Next
            End If

            If FLPanelCCUsers.Controls.Count > 0 Then
                For Each ctl As Label In FLPanelCCUsers.Controls.OfType(Of Label)().ToList()

                    If Not ctl.Text.Equals(_currentUser.Name) Then
                        If ctl.Text.Trim.EndsWith(";") Then
                            ctl.Text = Mid(ctl.Text, 1, ctl.Text.Length - 1)
                        End If
                        AddMailUserBox(ctl.Text, True)
                    End If

                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub tbrReplyMail_Click(ByVal sender As Object, ByVal e As EventArgs)
        ShowComposeMail(True)
    End Sub


    ''' <summary>
    ''' Sends the HTML through the page's emounicode script. If no document is loaded, the script
    ''' returns nothing or an empty string, or any exception occurs, the input is returned
    ''' unchanged.
    ''' </summary>
    Public Function ReplaceEmojiSymbolTounicode(htm As String) As String
        Dim originalHtml As String = htm

        Try
            If webrMail.Document IsNot Nothing Then
                htm = CStr(webrMail.Document.InvokeScript("emounicode", New String() {htm}))
                If String.IsNullOrEmpty(htm) Then
                    htm = originalHtml
                End If
            End If
        Catch ex As Exception
        End Try

        Return htm
    End Function

    ''' <summary>
    ''' Replaces each img in the element with ":title:" taken from its title attribute. For example,
    ''' an img titled smile becomes ":smile:". The edited markup is written back into the passed
    ''' element, so the element itself changes.
    ''' </summary>
    Public Function ReplaceEmojiImgToSymbol(htm As HtmlElement) As String
        Dim newHtml As String = Nothing
        Try
            Dim htmlContainer As HtmlElement = htm
            newHtml = htm.InnerHtml

            For Each img As HtmlElement In htmlContainer.GetElementsByTagName("img")
                Dim title As String = img.GetAttribute("title")
                ' This is a plain text replace of the image's OuterHtml, so an image is changed
                ' only where that exact text appears in the inner HTML string.
                newHtml = newHtml.Replace(img.OuterHtml, ":" & title & ":")
            Next
            htm.InnerHtml = newHtml

            Return htm.InnerHtml
        Catch ex As Exception
            LogData(ex)
        End Try
        ' Reached only after an exception. It returns the markup built so far, or Nothing if
        ' InnerHtml could not be read.
        Return newHtml
    End Function

    Private Sub ShowComposeMail(replymail As Boolean, Optional replyall As Boolean = False)
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shortens a file name for display. The limit is 25 characters, or 12 on Windows XP. A longer
    ''' name keeps its first mlen characters plus "...", so "QuarterlyFinancialReport2020.xlsx"
    ''' becomes "QuarterlyFinancialReport2...". A name exactly at the limit is left as it is.
    ''' </summary>
    Private Function TrimFile(fName As String) As String
        Try
            Dim mlen As Integer = 25
            If IsWindowsXPos Then mlen = 12
            Dim shortname As String = fName

            If (fName.Length > mlen) Then
                shortname = Mid(fName.ToString, 1, mlen)

                If shortname <> fName Then
                    shortname = String.Format("{0}...", shortname)
                    fName = shortname
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return fName
    End Function

    Private Sub tbrForwardMail_Click(ByVal sender As Object, ByVal e As EventArgs)
        ShowComposeMail(False)
    End Sub

#Region "Users"
    ''' <summary>
    ''' Disposes the user-selection dialog and clears the field, so the next selection creates a new
    ''' one.
    ''' </summary>
    Private Sub OnClose(ByVal fUsers As Common.SelectedUsersMaster)

        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub

    ''' <summary>
    ''' Takes the user-selection dialog's result. It rebuilds the To or CC panel, whichever _clickcc
    ''' chose, from the ";"-separated display names. The panel's chips are removed and Mailusers is
    ''' reset to the names still shown in the other panel, so the new list can re-add names that
    ''' were removed.
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As Common.SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Dim usecc As Boolean = False
        Try
            EditMail = True
            If Mailusers.Contains(_allUsers(0)) Then
                Mailusers.Remove(_allUsers(0))
            End If

            If Mailusers.Contains(_allUsers(1)) Then
                Mailusers.Remove(_allUsers(1))
            End If
            If _clickcc <> 0 Then
                usecc = True
            End If
            Dim fname() As String
            fname = Split(displayNames, ";")

            Dim fpnl As FlowLayoutPanel = If(usecc, FLPanelCCUsers, FLPanelUsers)

            ' Removal runs from the last index down, so removing a control does not shift the
            ' indexes still to be visited.
            For i As Integer = fpnl.Controls.Count - 1 To 0 Step -1
                If TypeOf fpnl.Controls(i) Is MailUsers Then
                    fpnl.Controls.Remove(fpnl.Controls(i))
                End If
            Next
            ' Names still shown in the other panel are registered again.
            Mailusers.Clear()
            For Each other As MailUsers In If(usecc, FLPanelUsers, FLPanelCCUsers).Controls.OfType(Of MailUsers)()
                If Not Mailusers.Contains(other.lblUserName.Text) Then Mailusers.Add(other.lblUserName.Text, other.lblUserName.Text)
            Next

            ' An empty key list leaves the panel with no chips, and the method returns before the
            ' dialog is disposed.
            If userKeys.Equals("") Then Exit Sub
            ' Split keeps empty pieces. A trailing semicolon, as in "Ann;Bob;", yields an empty
            ' name, which AddMailUserBox treats as adding no chip.
            For j As Integer = 0 To UBound(fname)
                AddMailUserBox(fname(j), usecc)
            Next
            fSelectUsers.Dispose()
            fSelectUsers = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Finds the first chip in the panel whose label equals the menu text and calls CloseUser on
    ''' it. It walks backwards, so indexes stay valid if closing removes the control.
    ''' </summary>
    Private Sub RemoveDepartment(ByVal fpnl As FlowLayoutPanel, ByVal mnutext As String)
        Try
            Dim cuser As Mail.MailUsers


            For i As Integer = fpnl.Controls.Count - 1 To 0 Step -1
                If TypeOf fpnl.Controls(i) Is MailUsers Then
                    cuser = CType(fpnl.Controls(i), MailUsers)
                    If cuser.lblUserName.Text.Equals(mnutext) Then
                        cuser.CloseUser()
                        Exit For
                    End If
                End If
            Next i
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub MyMenuItems_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim senderName As ToolStripMenuItem = CType(sender, ToolStripMenuItem)


            Dim mailtocc As Boolean = False
            ' _clickcc of 0 sends the menu item's name to the To panel. Any other value sends it
            ' to CC. The item is then shown as checked.
            If _clickcc = 0 Then
                AddMailUserBox(senderName.Text, mailtocc)
            Else
                mailtocc = True
                AddMailUserBox(senderName.Text, mailtocc)
            End If
            senderName.Checked = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes only the MailUsers chips, leaving the text box and other controls in the panel.
    ''' </summary>
    Private Sub RemoveAddedUsers(ByVal flp As FlowLayoutPanel)
        Try
            For i As Integer = flp.Controls.Count - 1 To 0 Step -1
                Dim ctl As Control = flp.Controls.Item(i)
                If TypeOf ctl Is MailUsers Then
                    flp.Controls.Remove(ctl)
                End If
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one entry that stands for all users to the To or CC panel. Mailusers is cleared first,
    ''' so earlier registrations cannot block it.
    ''' </summary>
    Private Sub AddAllUsers(ByVal allUser As String)
        Try
            Dim usecc As Boolean = False
            If _clickcc <> 0 Then
                usecc = True
            End If
            Mailusers.Clear()
            EditMail = True
            AddMailUserBox(allUser, usecc)
            Dim fpnl As FlowLayoutPanel = If(usecc, FLPanelCCUsers, FLPanelUsers)
            ' pnlTop is resized only while the panel shows no vertical scrollbar, so a scrolling
            ' panel keeps its current height. The departments are unchecked afterwards.
            If Not IsVScrollVisible(fpnl.Handle) Then
                pnlTop.Height = GetPanelTopHeight(False)
            End If

            If Not IsVScrollVisible(fpnl.Handle) Then
                pnlTop.Height = GetPanelTopHeight(False)
            End If
            UnCheckAllDepartments()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Compares the two strings ignoring case. String.Compare treats two Nothing values as equal
    ''' and Nothing as unequal to any string.
    ''' </summary>
    Private Function IsStringEqual(ByVal tagText As String, ByVal tagType As String) As Boolean

        If String.Compare(tagText, tagType, True) = 0 Then

            Return True
        Else

            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs an MSHTML editing command on a text range only when the range exists and the command is
    ''' both supported and enabled. The command always runs without showing its own UI.
    ''' </summary>
    Private Sub ExecuteCommandRange(ByVal range As IHTMLTxtRange, ByVal command As String, ByVal data As Object)
        Try
            If range IsNot Nothing AndAlso range.queryCommandSupported(command) AndAlso range.queryCommandEnabled(command) Then
                range.execCommand(command, False, data)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Image Capture"

    Private Sub AttachFile()
        Try
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Pop"

    ''' <summary>
    ''' Reads the window style bits of the handle through GetWindowLong and reports whether
    ''' WS_VSCROLL is set. IsHScrollVisible does the same test for WS_HSCROLL.
    ''' </summary>
    Public Function IsVScrollVisible(ByVal Hwnd As Long) As Boolean
        Dim curStyle As Integer = GetWindowLong(CType(Hwnd, Integer), GWL_STYLE)
        If ((curStyle And WS_VSCROLL) = WS_VSCROLL) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function IsHScrollVisible(ByVal Hwnd As Long) As Boolean
        Dim curStyle As Integer = GetWindowLong(CType(Hwnd, Integer), GWL_STYLE)
        Return (curStyle And WS_HSCROLL) <> 0
    End Function
#End Region


    Private Sub tbrDelete_Click(ByVal sender As Object, ByVal e As EventArgs)

        'Function deletes mails for either sent folder or inbox folder depending on which grid view shows
        If _fMail.dgvMailSent.Visible = True Then
            _fMail.DeleteMail(_fMail.dgvMailSent, _mailSentPath)
        Else
            _fMail.DeleteMail(_fMail.dgvMailInbox, _mailInboxPath)
        End If
    End Sub

    ''' <summary>
    ''' Toggles the close countdown. Pausing stops tmraClose and shows the Play image. Resuming
    ''' rebuilds _stoptime from the remaining time in the label.
    ''' </summary>
    Private Sub tbrPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tbrPause.Click
        Try
            ' A running timer whose label already reads 0:00:00 is left alone, so the countdown
            ' cannot be paused once it has finished.
            If tbrlbltmr.Text = "0:00:00" AndAlso tmraClose.Enabled Then Exit Sub

            If tmraClose.Enabled Then
                tmraClose.Enabled = False
                tbrPause.Image = My.Resources.Play
                tbrPause.ToolTipText = "Play"
            Else
                tbrPause.Image = My.Resources.Pause
                tbrPause.ToolTipText = "Pause"
                ' The label must hold three numeric parts, H:MM:SS. Otherwise the conversion
                ' throws and is logged, with the image already switched but the timer still off.
                Dim timeParts() As String = Split(tbrlbltmr.Text, ":")
                _hours = CLng(timeParts(0))
                _minutes = CLng(timeParts(1))
                _seconds = CLng(timeParts(2))
                _stoptime = Now
                ' The new stop time is now plus the remaining time. For example, "0:12:30" gives
                ' now plus 12 minutes 30 seconds.
                _stoptime = DateAdd("h", _hours, _stoptime)
                _stoptime = DateAdd("n", _minutes, _stoptime)
                _stoptime = DateAdd("s", _seconds, _stoptime)
                tmraClose.Enabled = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the announcement to the chosen file as RTF, replacing the file if it exists. There is
    ''' no Try here, so a write error reaches the caller.
    ''' </summary>
    Private Sub tbrSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        sfdAnnounce.Filter = "RTF Files|*.rtf"
        sfdAnnounce.FilterIndex = 2
        sfdAnnounce.DefaultExt = "*.rtf"
        sfdAnnounce.RestoreDirectory = True
        If sfdAnnounce.ShowDialog() = DialogResult.OK Then
            Dim sb As New StringBuilder()
            sb.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\b " & PRODUCT_NAME.ToUpper() & " ANNOUNCEMENT \b0}\line")
            sb.AppendLine("-----------------------------------------------------\line")
            sb.AppendLine("\b Date: \b0")
            sb.AppendLine(CStr(_receiveddate) & "\line")
            sb.AppendLine("\b Announcement From: \b0")
            ' When files are attached, the sender line ends with \line and the file list closes
            ' the paragraph with \par. Otherwise the sender line itself ends with \par, so the
            ' body always starts a new paragraph.
            If _files <> "" Then
                sb.AppendLine(_from & "\line")
                sb.Append("\b Files Attached:  \b0 ")
                sb.Append(_files & "\par")
            Else
                sb.AppendLine(_from & "\par")
            End If
            ' The body goes through EscapeRtf so that backslashes and braces in the message cannot
            ' open or close RTF groups.
            sb.AppendLine(EscapeRtf(_rmsg))
            sb.AppendLine("}")
            System.IO.File.WriteAllText(sfdAnnounce.FileName, sb.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Escapes RTF control characters, and turns Nothing into an empty string. Backslashes are
    ''' doubled first, so the backslashes added before braces are not doubled again. For example,
    ''' "a{b}\c" becomes "a\{b\}\\c".
    ''' </summary>
    Private Function EscapeRtf(ByVal text As String) As String
        If text Is Nothing Then Return String.Empty
        Return text.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
    End Function
#End Region
End Class
