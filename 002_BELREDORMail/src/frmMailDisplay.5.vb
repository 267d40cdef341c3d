' Manages the To and CC recipient chips of a mail display form, sizes its top header and
' received-files panels, paints grid cells, converts emoji in mail HTML and runs an auto-close
' countdown. Menu clicks, the user-selection dialog callback, reply-all and AddAllUsers all route
' names into AddMailUserBox. That method keeps three shared pieces of state in step: the Mailusers
' name registry, the _Emails suggestion list and _removeEmails. _clickcc chooses whether
' selections go to the CC panel (non-zero) or the To panel (zero). After recipients change, pnlTop
' is resized through GetPanelTopHeight.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports mshtml
Imports BELREDOR.Common
Imports BELREDOR.OMDB
Imports BELREDOR.User

#End Region
Partial Public Class frmMailDisplay
    Inherits BELREDOR.Plugin.Details
    Implements BELREDOR.Plugin.IMailForm

#Region "Methods"
    ''' <summary>
    ''' Adds one recipient chip to the To or CC panel and keeps the panel's FlatTextBox as its last
    ''' control. A name already registered in Mailusers returns at once, before any control is
    ''' touched. The current user's own name is blanked, so no chip is added, but the text box is
    ''' still re-added and the top panel resized.
    ''' </summary>
    Private Sub AddMailUserBox(ByVal username As String, ByVal cc As Boolean)
        Try
            If _currentUser IsNot Nothing AndAlso username.Trim.Equals(_currentUser.Name) Then username = String.Empty
            If Me.Mailusers.Contains(username) = True Then Exit Sub

            Dim flp As FlowLayoutPanel

            If cc Then flp = Me.FLPanelCCUsers Else flp = Me.FLPanelUsers
            Dim tb As FlatTextBox = Nothing
            ' The box is taken out and later re-added because a FlowLayoutPanel lays out controls
            ' in collection order. Appending it after the new chip keeps the typing box at the end
            ' of the row.
            For Each ctl As Control In flp.Controls
                If TypeOf ctl Is FlatTextBox Then
                    tb = DirectCast(ctl, FlatTextBox)
                    Exit For
                End If
            Next
            If tb IsNot Nothing Then
                tb.Size = New Size(150, 22)
                flp.Controls.Remove(tb)
            End If
            If String.IsNullOrEmpty(username) = False Then
                Dim UserLable As New MailUsers(username, cc)
                AddHandler UserLable.RemoveUser, AddressOf OnUserRemoved
                UserLable.Dock = DockStyle.None
                flp.Controls.Add(UserLable)
                If tb IsNot Nothing Then
                    flp.Controls.Add(tb)
                End If
                ' The name is stored as both item and key, which is what the Contains check near
                ' the top of this method tests on later calls.
                Me.Mailusers.Add(username, username)

                ' The name moves out of the suggestion list so TtextChanged stops offering it.
                ' Only the first matching entry is kept in _removeEmails, while RemoveAll drops
                ' every entry with that exact, case-sensitive name.
                Dim m As MailUser = _Emails.Find(Function(c) c.name.Equals(username))
                If m IsNot Nothing Then Me._removeEmails.Add(m)
                _Emails.RemoveAll(Function(c) c.name.Equals(username))

                For Each c As Control In flp.Controls
                    If TypeOf c Is FlatTextBox Then
                        c.Size = New Size(100, 24)


                        ' The box fills what is left of the row: panel width minus its left edge,
                        ' the new chip's width and 20 px. Example: panel 400, Left 180, chip 120
                        ' gives 400 - (180 + 120 + 20) = 80, which is kept. With Left 260 the
                        ' result is 0, so the box falls back to 100 x 24.
                        c.Width = flp.Width - (c.Left + UserLable.Size.Width + 20)
                        If c.Width >= 50 Then
                        Else
                            c.Size = New Size(100, 24)
                        End If
                        Exit For
                    End If
                Next
            Else
                If tb IsNot Nothing Then
                    flp.Controls.Add(tb)
                End If
            End If

            ' The top panel height is recomputed after every add, including the blanked-name case
            ' where only the text box was moved.
            pnlTop.Height = Me.GetPanelTopHeight(False)
            pnlTop.Height = Me.GetPanelTopHeight(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Private Sub ChangeUsersInTextbox(ByVal username As String, ByVal cc As Boolean)

    End Sub
    ''' <summary>
    ''' Leaves the box empty with focus. The ";" check runs on the old text first, and Strings.Right
    ''' of an empty text returns "", so ";" is appended before the clear.
    ''' </summary>
    Private Sub Users_click(ByVal txtb As FlatTextBox)
        Try
            With txtb.TBox
                If Not (Strings.Right(.Text, 1).Equals(";")) Then
                    .Text += ";"
                End If
                txtb.TBox.Clear()
                txtb.Focus()
            End With
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Paints a cell as an icon followed by the cell's value, taking the image and group flag from
    ''' the row's column-0 cell. That cell must be a PlainTextAndImageCell; anything else makes
    ''' CType throw, and the exception is only logged. Group rows draw a 14 x 14 icon with text at
    ''' +18 px. Other rows draw a 5 px wide image at its native size, or scale it to 8 x 8, with
    ''' text at +16 px. Text is white when the cell is selected and black otherwise.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            Dim MaxTextSize As Integer
            MaxTextSize = e.FormattedValue.ToString().Length
            Dim celllocation As New Point(e.CellBounds.X + 10, e.CellBounds.Y + 3)
            Using drawFont As New Font("Segoe UI", 9, FontStyle.Regular)
            If CType(dgv(0, e.RowIndex), PlainTextAndImageCell).IsGroup = True Then
                celllocation = New Point(e.CellBounds.X + 18, e.CellBounds.Y + 3)
                e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 3, 14, 14)
            Else
                celllocation = New Point(e.CellBounds.X + 16, e.CellBounds.Y + 3)
                If CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image.Width = 5 Then
                    e.Graphics.DrawImageUnscaled(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 5, e.CellBounds.Y + 6)
                Else
                    e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 3, e.CellBounds.Y + 6, 8, 8)
                End If
            End If
            If dgv(e.ColumnIndex, e.RowIndex).Selected Then
                TextRenderer.DrawText(e.Graphics, CStr(dgv(e.ColumnIndex, e.RowIndex).Value), drawFont, celllocation, Color.White)
            Else
                TextRenderer.DrawText(e.Graphics, CStr(dgv(e.ColumnIndex, e.RowIndex).Value), drawFont, celllocation, Color.Black)
            End If
            End Using

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finds suggestions for the recipient fragment being typed, which is the trimmed text after
    ''' the last ";". Example: "Ann; jo" gives the fragment "jo" and the pattern " JO". That matches
    ''' " JOHN SMITH" but not " MAJOR". Matches are ordered by Rank, highest first, and capped at
    ''' 50.
    ''' </summary>
    Private Sub TtextChanged(ByVal txtb As FlatTextBox)
        Try

            Dim i As Integer = 0
            Dim targetString As String = Trim(txtb.TBox.Text)
            Dim comaindex As Short
            If targetString.IndexOf(";") > -1 Then
                comaindex = targetString.LastIndexOf(";")
                targetString = Trim(targetString.Substring(comaindex + 1))

            End If

            ' An empty fragment, such as text ending in ";", exits before _ctxt is updated.
            If String.IsNullOrEmpty(targetString) = True Then Exit Sub
            ' The pattern puts a space before the typed text, so a name matches where the typed
            ' text starts a word in it; a space is put before each name so a match at its very
            ' start is found too. Like treats any ?, *, # or [ the user types as a wildcard.
            Dim tempstring As String = " " & UCase(targetString)
            Dim matchedUsers As IEnumerable(Of MailUser) = From c In _Emails _
                                                Where (" " & UCase(c.name)) Like "*" & tempstring & "*" _
                                                Select c _
                                                Order By c.Rank Descending _
                                                Take 50

            For Each UserValue As MailUser In matchedUsers
                Dim s As String() = New String() {UserValue.name}
                Using searchFont As Font = New Font("Segoe UI", 11, FontStyle.Regular)

                ' Only matches tied to a non-zero user id are looked up through UserServices, and
                ' each lookup is a separate call. If GetUser returns Nothing, reading Status
                ' throws. That ends the loop, and _ctxt is left unchanged.
                If UserValue.userid <> 0 Then


                    Dim userDetails As UserInfo
                    userDetails = UserServices.GetUser(UserValue.userid)
                    If userDetails.Status.Equals("F") = True Then

                    ElseIf userDetails.Status.Equals("") = True Then

                    ElseIf userDetails.Status.Equals("mobile") = True Then

                    Else

                    End If
                End If
                i = i + 1
                End Using

            Next
            ' _ctxt records which box the last completed suggestion pass came from.
            _ctxt = txtb


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' With display True, adds up the three header panels that are always counted, plus the
    ''' recipients panel when visible and the file panel when it has height and at least one item.
    ''' It also adds the first pnlDCenter child named lblAnnouncementTo. With False, it calls IsMail
    ''' and returns GetFileHeight. On an exception the function ends without a Return, so it yields
    ''' the Integer default of 0.
    ''' </summary>
    Private Function GetPanelTopHeight(ByVal display As Boolean) As Integer
        Dim FINALpnlTopHeight As Integer = 0
        Dim pnlTopVisibleCtrlesH As Integer = 0

        Try
            If display Then
                pnlTopVisibleCtrlesH = pnlphotocenter.Height + pnlAnnline.Height + pnlHeaderTop.Height

                If PnlccToUsers.Visible Then
                    pnlTopVisibleCtrlesH = pnlTopVisibleCtrlesH + PnlccToUsers.Height
                End If
                If pnlFileReceived.Height > 0 AndAlso lsvFiles.Items.Count >= 1 Then
                    pnlTopVisibleCtrlesH = pnlTopVisibleCtrlesH + pnlFileReceived.Height
                End If
                For Each ctrl As Control In pnlDCenter.Controls
                    If ctrl.Name = "lblAnnouncementTo" Then
                        pnlTopVisibleCtrlesH = pnlTopVisibleCtrlesH + ctrl.Height
                        Exit For
                    End If
                Next
                FINALpnlTopHeight = pnlTopVisibleCtrlesH
            Else
                IsMail()
                FINALpnlTopHeight = FINALpnlTopHeight + GetFileHeight()
            End If




            Return FINALpnlTopHeight
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Counts the visual rows in lsvFiles by grouping item tops that lie within 4 px of an already
    ''' recorded top. Example: tops 2, 3, 30, 31 and 58 give rows at 2, 30 and 58, so the result is
    ''' 3. Each item adds at most one entry, so a non-empty list gives a count between 1 and the
    ''' item count. Exceptions return 1.
    ''' </summary>
    Private Function GetFileRowCount() As Integer
        Try
            Dim rowCount As Integer = lsvFiles.Items.Count
            If rowCount = 0 Then Return 0

            Dim distinctRows As New List(Of Integer)()

            For Each item As ListViewItem In lsvFiles.Items
                Dim bounds As Rectangle = item.Bounds
                Dim itemTop As Integer = bounds.Top
                Dim isDuplicate As Boolean = False

                For Each existingY As Integer In distinctRows
                    If Math.Abs(existingY - itemTop) <= 4 Then ' approx tolerance
                        isDuplicate = True
                        Exit For
                    End If
                Next

                If Not isDuplicate Then
                    distinctRows.Add(itemTop)
                End If
            Next

            If distinctRows.Count >= 1 AndAlso distinctRows.Count <= rowCount Then
                Return distinctRows.Count
            ElseIf rowCount > 4 Then
                Return 3 ' scroll likely, so we can't trust row height
            ElseIf rowCount > 1 Then
                Return 2
            Else
                Return 1
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return 1
    End Function
    ''' <summary>
    ''' Sizes the received-files panel to its items. With no items the panel is hidden with zero
    ''' height. Otherwise the vertical span of the items is measured, and a per-row height of at
    ''' least 28 px is derived from it. More than five rows caps the panel at five rows and turns
    ''' scrolling on.
    ''' </summary>
    Private Sub ResizeFileReceivedPanel()
        Try
            ' Early exit if no file items
            If lsvFiles Is Nothing OrElse lsvFiles.Items.Count = 0 Then
                pnlFileReceived.Visible = False
                pnlFileReceived.Height = 0
                Return
            End If

            pnlFileReceived.Visible = True

            ' Cache results from GetFileRowCount
            Dim rowCount As Integer = GetFileRowCount()

            ' ListView height and top
            Dim lsvHeight As Integer = 0
            Dim lsvTop As Integer = Integer.MaxValue
            Dim lsvBottom As Integer = 0

            ' Calculate actual visible bounds only once
            For Each itemX As ListViewItem In lsvFiles.Items
                ' Items with zero-height bounds are not counted in the span, so lsvTop and
                ' lsvBottom come only from laid-out items.
                If itemX.Bounds.Height > 0 Then
                    lsvTop = Math.Min(lsvTop, itemX.Bounds.Top)
                    lsvBottom = Math.Max(lsvBottom, itemX.Bounds.Bottom)
                End If
            Next

            If lsvBottom > 0 AndAlso lsvTop < Integer.MaxValue Then
                lsvHeight = lsvBottom - lsvTop
            End If

            ' Row height calculation
            Dim rowHeight As Integer = 28
            If lsvHeight > 0 AndAlso rowCount > 0 Then
                ' Example: a 56 px span over 2 rows gives Ceiling(28) = 28. A 210 px span over 7
                ' rows gives 30.
                rowHeight = Math.Max(28, CInt(Math.Ceiling(lsvHeight / rowCount)))
            End If

            Dim needsScroll As Boolean = (rowCount > 5)
            Dim totalHeight As Integer

            ' Final height calculation
            If Not needsScroll Then
                If lsvBottom > 0 Then
                    ' lsvBottom can only be positive if some item also set lsvTop, so the padding
                    ' mirrors the top offset, with a minimum of 2. Example: top 4 and bottom 60
                    ' give Max(60 + 4 + 2, 23) = 66.
                    Dim bottomPadding As Integer = Math.Max(If(lsvTop < Integer.MaxValue, lsvTop, 2), 2)
                    totalHeight = Math.Max(lsvBottom + bottomPadding + 2, 23)
                ElseIf rowCount <= 1 Then
                    ' A single row whose bounds could not be measured gets a fixed 42 px.
                    totalHeight = Math.Max(42, 23)
                Else
                    totalHeight = Math.Max(rowHeight * rowCount + 6, 23)
                End If
            Else
                ' When scrolling, exactly five rows are shown. Example: a 30 px row height gives
                ' 150 px.
                totalHeight = Math.Max(rowHeight * 5, 23)
            End If

            ' Enable/disable ListView scrolling
            lsvFiles.Scrollable = needsScroll
            lsvFiles.AllowVerticalScroll = needsScroll
            ' The separator line and the playing row add to the height only while they exist and
            ' are visible.
            Dim lineHeight As Integer = If(pnlLineFiles IsNot Nothing AndAlso pnlLineFiles.Visible, pnlLineFiles.Height, 0)
            Dim lineHeight1 As Integer = If(pnlPlayingRow IsNot Nothing AndAlso pnlPlayingRow.Visible, pnlPlayingRow.Height, 0)
            ' Example: 66 + 6 with a visible 1 px line and a hidden playing row gives 73.
            pnlFileReceived.Height = totalHeight + 6 + lineHeight + lineHeight1


            'Padding adjustment
            pnlSFiles.Padding = New Padding(0, 3, 0, 3)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 in every case, so the display-False branch of GetPanelTopHeight contributes no
    ''' file height.
    ''' </summary>
    Private Function GetFileHeight() As Integer
        Try


            Return 0
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Reassigns pnlTop.Height in two passes chosen by _defaultView and IsMail. In default view,
    ''' mail forms are resized in the first pass only when shorter than 134 px. In the second pass,
    ''' non-default mail forms are resized only when shorter than 140 px. The unconditional
    ''' assignment between the passes means the second pass's thresholds test the freshly computed
    ''' height.
    ''' </summary>
    Private Sub Adjustfilespace()
        Try
            If _defaultView = False Then

                If IsMail() = True Then
                    pnlTop.Height = Me.GetPanelTopHeight(False)

                Else
                    pnlTop.Height = Me.GetPanelTopHeight(False)

                End If
            Else
                If IsMail() = True Then
                    If pnlTop.Height < 134 Then
                        pnlTop.Height = Me.GetPanelTopHeight(False)

                    End If


                Else
                    pnlTop.Height = Me.GetPanelTopHeight(False)

                End If
            End If
            pnlTop.Height = Me.GetPanelTopHeight(False)
            If _defaultView = False Then
                If IsMail() = True Then
                    If pnlTop.Height < 140 Then
                        pnlTop.Height = Me.GetPanelTopHeight(False)

                    End If

                End If
            Else
                If IsMail() = True Then
                    pnlTop.Height = Me.GetPanelTopHeight(False)


                Else
                    pnlTop.Height = Me.GetPanelTopHeight(False)

                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds chips for reply-all from the Label controls sitting directly in the To and CC
    ''' panels. Labels showing the current user's name are skipped, and one trailing ";" is
    ''' stripped. _currentUser must be set, or reading its Name throws and the rest of the copy is
    ''' abandoned.
    ''' </summary>
    Private Sub ReplyAllUsers()
        Try
            If FLPanelUsers.Controls.Count > 0 Then
                ' Only the name labels are read, from a copy of the list, since adding a user
                ' adds a chip to the panel.
                For Each lb As Label In FLPanelUsers.Controls.OfType(Of Label)().ToList()
                    If Not (lb.Text.Equals(_currentUser.Name)) Then
                        If lb.Text.Trim.EndsWith(";") = True Then lb.Text = Mid(lb.Text, 1, lb.Text.Length - 1)
                        ' AddMailUserBox then drops any name that is already registered, so
                        ' repeated labels give one chip.
                        AddMailUserBox(lb.Text, False)
                    End If

                Next
            End If
            If FLPanelCCUsers.Controls.Count > 0 Then
                For Each lb1 As Label In FLPanelCCUsers.Controls.OfType(Of Label)().ToList()
                    If Not (lb1.Text.Equals(_currentUser.Name)) Then
                        If lb1.Text.Trim.EndsWith(";") = True Then lb1.Text = Mid(lb1.Text, 1, lb1.Text.Length - 1)

                        AddMailUserBox(lb1.Text, True)
                    End If

                Next

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reply opens the composer with replymail True; forward passes False.
    ''' </summary>
    Private Sub tbrReplyMail_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ShowComposeMail(True)
    End Sub
    ''' <summary>
    ''' Asks the loaded page's emounicode script function to convert the HTML. The input is returned
    ''' unchanged when there is no document, when the script result is empty, or when InvokeScript
    ''' throws; exceptions are swallowed without logging.
    ''' </summary>
    Public Function ReplaceEmojiSymbolTounicode(ByVal htm As String) As String
        Dim temphtm As String = htm
        Try
            If webrMail.Document IsNot Nothing Then
                htm = CStr(webrMail.Document.InvokeScript("emounicode", New String() {htm}))
                If String.IsNullOrEmpty(htm) = True Then htm = temphtm
            End If

        Catch ex As Exception
        End Try
        Return htm
    End Function
    ''' <summary>
    ''' Replaces each img in the element with its title wrapped in colons, for example an image
    ''' titled smile becomes ":smile:". The edited text is written back to the element, and
    ''' InnerHtml is read again, so the caller gets the markup as the browser re-serialises it. If
    ''' the element itself fails, the last value of strString is returned, which may be Nothing.
    ''' </summary>
    Public Function ReplaceEmojiImgToSymbol(ByVal htm As HtmlElement) As String
        Dim strString As String = Nothing
        Try
            Dim objHTMLElement As HtmlElement = htm
            strString = htm.InnerHtml
            For Each objInnerImageElement As HtmlElement In objHTMLElement.GetElementsByTagName("img")
                Dim strTitle As String = objInnerImageElement.GetAttribute("title")
                strString = strString.Replace(objInnerImageElement.OuterHtml, ":" + strTitle + ":")

            Next
            htm.InnerHtml = strString
            strString = htm.InnerHtml
            Return strString
        Catch ex As Exception
            LogData(ex)
        End Try
        Return strString
    End Function
    Private Sub ShowComposeMail(ByVal replymail As Boolean, Optional ByVal replyall As Boolean = False)
        Try

        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Shortens file names longer than 25 characters, or 12 when IsWindowsXPos, to that many
    ''' characters plus "...". Example: "quarterly_financial_report_final.xlsx" (37 characters)
    ''' becomes "quarterly_financial_repor...". A Nothing name throws on Length, and the exception
    ''' is logged, so Nothing is returned.
    ''' </summary>
    Private Function TrimFile(ByVal fName As String) As String
        Try
            Dim strLength As Integer = 25
            If IsWindowsXPos Then strLength = 12
            Dim sTemp As String = fName
            If fName.Length > strLength Then

                sTemp = Mid(fName.ToString, 1, strLength)

                If sTemp <> fName Then sTemp = String.Format("{0}...", sTemp) : fName = sTemp

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return fName
    End Function
    Private Sub tbrForwardMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ShowComposeMail(False)
    End Sub
    ''' <summary>
    ''' Releases the user-selection dialog; fSelectUsers must not already be Nothing.
    ''' </summary>
    Private Sub OnClose(ByVal fUsers As SelectedUsersMaster)
        fSelectUsers.Dispose()
        fSelectUsers = Nothing
    End Sub
    ''' <summary>
    ''' Callback from the selection dialog with ";"-separated display names, for example "Ann;Bob"
    ''' gives two chips. The target panel is chosen by _clickcc. Every chip in that panel is removed
    ''' before the new names are added.
    ''' </summary>
    Private Sub OnSelectedUsers(ByVal fUsers As SelectedUsersMaster, ByVal displayNames As String, ByVal userKeys As String)
        Try
            Dim strusers() As String
            Dim isCC As Boolean = False
            Dim flp As FlowLayoutPanel

            Me.EditMail = True
            If Mailusers.Contains(_allUsers(0)) Then

                Mailusers.Remove(_allUsers(0))

            End If
            If Mailusers.Contains(_allUsers(1)) Then

                Mailusers.Remove(_allUsers(1))

            End If
            If _clickcc <> 0 Then isCC = True
            If isCC Then flp = Me.FLPanelCCUsers Else flp = Me.FLPanelUsers
            strusers = Split(displayNames, ";")
            With flp
                ' Removing while walking backwards leaves the indexes still to be visited
                ' unchanged.
                For i As Integer = .Controls.Count - 1 To 0 Step -1

                    If TypeOf (.Controls(i)) Is MailUsers Then
                        .Controls.Remove(.Controls(i))

                    End If

                Next
            End With
            ' Mailusers is emptied after the chips are removed, so the new selection is not
            ' dropped as duplicates. Names still shown in the other panel are registered again.
            Mailusers.Clear()
            Dim otherFlp As FlowLayoutPanel = If(isCC, Me.FLPanelUsers, Me.FLPanelCCUsers)
            For Each ctl As Control In otherFlp.Controls
                If TypeOf ctl Is MailUsers Then
                    Dim otherName As String = DirectCast(ctl, MailUsers).lblUserName.Text
                    If Not Mailusers.Contains(otherName) Then Mailusers.Add(otherName, otherName)
                End If
            Next

            ' With no keys selected the target panel stays empty. This path also does not dispose
            ' the dialog.
            If userKeys.Equals("") Then Exit Sub

            For i As Integer = 0 To UBound(strusers)

                ' Each name goes through AddMailUserBox's filters, so the current user and
                ' duplicates get no chip.
                AddMailUserBox(strusers(i), isCC)

            Next


            fSelectUsers.Dispose()
            fSelectUsers = Nothing
        Catch ex As Exception
            LogData(ex)

        End Try

    End Sub
    ''' <summary>
    ''' Closes the first chip, scanning from the end, whose label text exactly equals mnutext, so
    ''' the most recently added match goes. Only one chip is closed per call.
    ''' </summary>
    Private Sub RemoveDepartment(ByVal fpnl As FlowLayoutPanel, ByVal mnutext As String)
        Try
            With fpnl
                For i As Integer = .Controls.Count - 1 To 0 Step -1
                    If TypeOf (.Controls(i)) Is MailUsers Then
                        Dim cntl As MailUsers = DirectCast(.Controls(i), MailUsers)
                        If cntl.lblUserName.Text.Equals(mnutext) Then
                            cntl.CloseUser()
                            Exit Sub

                        End If
                    End If

                Next
            End With
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Adds the clicked menu item's text as a recipient, in To when _clickcc is zero and in CC
    ''' otherwise. The item is ticked even when AddMailUserBox skipped the name as a duplicate.
    ''' </summary>
    Private Sub MyMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim mnuitem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            Dim isCC As Boolean = False
            If _clickcc = 0 Then
                AddMailUserBox(mnuitem.Text, isCC)
            Else
                isCC = True
                AddMailUserBox(mnuitem.Text, isCC)
            End If
            mnuitem.Checked = True

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes only the chips and leaves the text box in place. The names stay in Mailusers, so
    ''' they are still treated as duplicates until the registry is cleared.
    ''' </summary>
    Private Sub RemoveAddedUsers(ByVal flp As FlowLayoutPanel)
        Try

            With flp
                For i As Integer = .Controls.Count - 1 To 0 Step -1

                    If TypeOf (.Controls(i)) Is MailUsers Then
                        .Controls.Remove(.Controls(i))

                    End If

                Next
            End With

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the whole name registry for both panels, then adds the single allUser entry to the
    ''' panel chosen by _clickcc. Chips already shown are not removed here. The top panel is resized
    ''' only while that panel shows no vertical scrollbar, and the department menu items are then
    ''' unticked.
    ''' </summary>
    Private Sub AddAllUsers(ByVal allUser As String)
        Try
            Dim isCC As Boolean = False
            If _clickcc <> 0 Then isCC = True
            Dim flp As FlowLayoutPanel
            If isCC Then flp = Me.FLPanelCCUsers Else flp = Me.FLPanelUsers
            Mailusers.Clear()
            EditMail = True

            AddMailUserBox(allUser, isCC)


            If IsVScrollVisible(flp.Handle) = False Then
                pnlTop.Height = Me.GetPanelTopHeight(False)

            End If
            If IsVScrollVisible(flp.Handle) = False Then
                pnlTop.Height = Me.GetPanelTopHeight(False)

            End If
            UnCheckAllDepartments()

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Case-insensitive comparison through String.Compare with ignoreCase True; two Nothing values
    ''' count as equal.
    ''' </summary>
    Private Function IsStringEqual(ByVal tagText As String, ByVal tagType As String) As Boolean
        If String.Compare(tagText, tagType, True) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' AndAlso short-circuits, so the support and enabled queries run only on a non-null range, and
    ''' the command runs only when both are true. It runs with showUI False.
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
    Private Sub AttachFile()
    End Sub
    ''' <summary>
    ''' Tests the WS_VSCROLL bit in the window's style as read by GetWindowLong, rather than
    ''' measuring any scrollbar.
    ''' </summary>
    Public Function IsVScrollVisible(ByVal Hwnd As Long) As Boolean

        ' You either have vertical scroll bar
        If (GetWindowLong(Hwnd, GWL_STYLE) And WS_VSCROLL) = WS_VSCROLL Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Same check for WS_HSCROLL; CBool turns any non-zero masked value into True.
    ''' </summary>
    Public Function IsHScrollVisible(ByVal Hwnd As Long) As Boolean
        ' Or a horizontal scroll bar
        Return CBool(GetWindowLong(Hwnd, GWL_STYLE) And WS_HSCROLL)
    End Function

#End Region
#Region "Old Code Commented"

    ''' <summary>
    ''' Deletes from the sent grid while it is visible, and from the inbox grid otherwise, each with
    ''' its own store path.
    ''' </summary>
    Private Sub tbrDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If _fMail.dgvMailSent.Visible Then
            _fMail.DeleteMail(_fMail.dgvMailSent, _mailSentPath)
        Else
            _fMail.DeleteMail(_fMail.dgvMailInbox, _mailInboxPath)
        End If
    End Sub
    ''' <summary>
    ''' Counts down to _stoptime and closes the form and its tab once that time has passed. On Error
    ''' Resume Next lets any failing statement be skipped. Example: 3725 s left gives 62 min and 5
    ''' s, then 1 h and 2 min, shown as "1:02:05"; hours are not zero-padded.
    ''' </summary>
    Private Sub tmraClose_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmraClose.Tick
        On Error Resume Next
        Dim remainingSeconds, remainingMinutes, remainingHours As Long
        Dim dtCurrent As DateTime
        dtCurrent = Now()
        If dtCurrent > _stoptime Then
            tbrlbltmr.Text = "0:00:00"
            tbrlbltmr.Text = "Closing..."
            ' The timer is stopped before Close so no further tick repeats the close.
            tmraClose.Enabled = False
            Me.Close()
            CloseTab()
            Return
        End If

        remainingSeconds = DateDiff("s", dtCurrent, _stoptime)
        remainingMinutes = remainingSeconds \ 60
        remainingSeconds = remainingSeconds - (remainingMinutes * 60)
        remainingHours = remainingMinutes \ 60
        remainingMinutes = remainingMinutes - (remainingHours * 60)


        tbrlbltmr.Text = Format(remainingHours, "") _
        & ":" & Format(remainingMinutes, "00") _
        & ":" & Format(remainingSeconds, "00")
    End Sub
    ''' <summary>
    ''' Toggles the countdown. Pausing stops the timer and leaves the remaining time on the label.
    ''' Resuming parses the label as h:mm:ss and sets _stoptime to now plus that time, so paused
    ''' time is not counted. Example: "0:04:30" gives now + 4 min 30 s.
    ''' </summary>
    Private Sub tbrPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbrPause.Click
        Try


            ' A running timer that already shows zero is closing, so clicks are ignored.
            If tbrlbltmr.Text = "0:00:00" AndAlso tmraClose.Enabled = True Then
                Exit Sub

            End If
            If tmraClose.Enabled = True Then

                tmraClose.Enabled = False

                tbrPause.Image = My.Resources.Play
                tbrPause.ToolTipText = "Play"
            Else
                tbrPause.Image = My.Resources.Pause
                tbrPause.ToolTipText = "Pause"

                ' A label with fewer than two colons makes the indexing below throw. The icon has
                ' already been changed by then, the exception is logged and the timer stays off.
                Dim arrTime() As String = Split(tbrlbltmr.Text, ":")

                _hours = arrTime(0)
                _minutes = arrTime(1)
                _seconds = arrTime(2)

                _stoptime = Now()
                _stoptime = DateAdd("h", _hours, _stoptime)
                _stoptime = DateAdd("n", _minutes, _stoptime)
                _stoptime = DateAdd("s", _seconds, _stoptime)

                tmraClose.Enabled = True

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
