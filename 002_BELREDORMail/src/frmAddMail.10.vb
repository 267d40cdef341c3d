' Part of the frmAddMail form. It filters and paints the recipient suggestion grid while a To or
' CC box is being typed in, and sizes the top header panel from its sub-panels and attachment
' list. It also refills the recipient boxes for reply-all and converts emoji between images,
' symbol text and the browser script's form. TtextChanged marks each grid row with IsGroup and an
' Image, and RenderCellText reads both back when painting. Adjustfilespace sets pnlAttach.Height
' before calling GetPanelTopHeight, because that value feeds into GetFileHeight.
Imports OM.DAO
Imports BELREDOR.User
Imports System.Data.SqlClient
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports OM.Packet
Imports BELREDOR.File.File
Imports System.Runtime.InteropServices
Imports OM.Structure

Partial Public Class frmAddMail
    Inherits BELREDOR.Plugin.Details

#Region "Declare"

#End Region

#Region "Sypop functions..."
    ''' <summary>
    ''' Paints a suggestion cell as an icon followed by text, taking the icon and the group flag
    ''' from column 0 of the same row. Group rows get a 14x14 icon at X+2 with text at X+18. Person
    ''' rows get a small icon near X+3 to X+5 with text at X+16. The text is white on a selected
    ''' cell and black otherwise.
    ''' </summary>
    Private Sub RenderCellText(ByVal e As DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        Try
            Dim alength As Integer = e.FormattedValue.ToString.Length
            Dim _location As New Point(e.CellBounds.X + 10, e.CellBounds.Y + 3)
            Using _font As New Font("Segoe UI", 9, FontStyle.Regular)

                ' Column 0 must hold a PlainTextAndImageCell. Any other cell type throws here, the
                ' exception is logged, and nothing is drawn for the cell.
                If CType(dgv(0, e.RowIndex), PlainTextAndImageCell).IsGroup Then
                    _location = New Point(e.CellBounds.X + 18, e.CellBounds.Y + 3)
                    e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 2, e.CellBounds.Y + 3, 14, 14)
                Else
                    _location = New Point(e.CellBounds.X + 16, e.CellBounds.Y + 3)

                    ' An image exactly 5 pixels wide is drawn at its natural size. Any other width
                    ' is scaled into an 8x8 box.
                    If CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image.Width = 5 Then
                        e.Graphics.DrawImageUnscaled(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 5, e.CellBounds.Y + 6)
                    Else
                        e.Graphics.DrawImage(CType(dgv(0, e.RowIndex), PlainTextAndImageCell).Image, e.CellBounds.X + 3, e.CellBounds.Y + 6, 8, 8)
                    End If
                End If

                If dgv(e.ColumnIndex, e.RowIndex).Selected Then
                    TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString, _font, _location, Color.White)
                Else
                    TextRenderer.DrawText(e.Graphics, dgv(e.ColumnIndex, e.RowIndex).Value.ToString, _font, _location, Color.Black)
                End If
            End Using

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the suggestion grid dgvUsers from _Emails for the text in the given box. It shows
    ''' the grid under that box, or hides it when nothing matches.
    ''' </summary>
    Private Sub TtextChanged(txtb As FlatTextBox)
        Try
            Dim frindex As Integer = 0
            Dim search As String = Trim(txtb.TBox.Text)
            ' if text box is multi user copy first part of array and create new search
            If search.IndexOf(";") > -1 Then
                ' Only the entry after the last semicolon is searched, so typing "Ann; Bo"
                ' searches for "Bo".
                Dim i As Int16 = search.LastIndexOf(";")
                search = Trim(search.Substring(i + 1))
            End If
            ' if search empty
            If String.IsNullOrEmpty(search) Then
                ' clear all list
                dgvUsers.Rows.Clear()
                ' and hide
                dgvUsers.Visible = False
                Exit Sub
            ElseIf dgvUsers.ColumnCount = 0 Then
                ' A grid with no columns cannot take rows, so the search does nothing.
                Exit Sub
            End If
            'and do search
            Dim pattern As String = " " & UCase(search)
            ' Both sides are upper-cased and prefixed with a space, so a match must start at a
            ' word. "an" matches "Jo Anderson" through " AN", but it does not match "Joan".
            ' Matches are ordered by Rank, highest first.
            Dim ls = From c In _Emails Where UCase(" " & c.name).Contains(pattern) Select c Order By c.Rank Descending
            dgvUsers.AllowUserToAddRows = False
            dgvUsers.Rows.Clear()
            ' With added rows disallowed and the grid just cleared, this starts at 0 and then
            ' tracks the index of the row just added.
            frindex = dgvUsers.RowCount
            For Each p As MailUser In ls
                dgvUsers.Rows.Add(New [String]() {p.name})
                ' set default font
                Dim _font As New Font("Segoe UI", 11, FontStyle.Regular)
                dgvUsers.Rows(frindex).Height = 20
                dgvUsers(0, frindex).ReadOnly = True
                dgvUsers(0, frindex).Style.ForeColor = Color.FromArgb(64, 108, 191)
                dgvUsers(0, frindex).Style.Font = _font
                ' A nonzero userid marks a person row, tagged with that id. Status "F" shows the
                ' offline icon, an empty status the online icon, "mobile" the host's mobile image,
                ' and any other value the idle icon. A zero userid marks a group, tagged with
                ' userskey.
                If p.userid <> 0 Then
                    ' user
                    CType(dgvUsers(0, frindex), PlainTextAndImageCell).Tag = p.userid
                    ' One user lookup is made for each matching person row.
                    Dim u As UserInfo = UserServices.GetUser(p.userid)
                    If u.Status.Equals("F") Then
                        CType(dgvUsers(0, frindex), PlainTextAndImageCell).Image = My.Resources.useroffline1
                    ElseIf u.Status.Equals("") Then
                        CType(dgvUsers(0, frindex), PlainTextAndImageCell).Image = My.Resources.useronline1
                    ElseIf u.Status.Equals("mobile") Then
                        CType(dgvUsers(0, frindex), PlainTextAndImageCell).Image = _host.GetMobileStatusImagePlugin()
                    Else
                        CType(dgvUsers(0, frindex), PlainTextAndImageCell).Image = My.Resources.useridle3
                    End If
                    CType(dgvUsers(0, frindex), PlainTextAndImageCell).IsGroup = False
                Else
                    CType(dgvUsers(0, frindex), PlainTextAndImageCell).Tag = p.userskey
                    CType(dgvUsers(0, frindex), PlainTextAndImageCell).Image = My.Resources.gcc
                    CType(dgvUsers(0, frindex), PlainTextAndImageCell).IsGroup = True
                End If

                frindex += 1
            Next
            If dgvUsers.RowCount > 0 Then
                dgvUsers.Visible = True
            Else
                dgvUsers.Visible = False
            End If
            ' Focus is called only when there are rows, and its result decides whether the grid is
            ' positioned and sized.
            If dgvUsers.RowCount > 0 AndAlso txtb.TBox.Focus Then
                Dim listTop As Integer
                ' For the CC box the list sits below both the To and CC panels. For any other box
                ' it sits below the To panel. X aligns with the text box within its grandparent.
                If txtb.Name.Equals("txtMailUserCC2") Then
                    listTop = pnlCC.Size.Height + pnlto.Size.Height
                Else
                    listTop = pnlto.Size.Height
                End If
                dgvUsers.Location = New Point(txtb.Parent.Parent.Location.X + txtb.Location.X, listTop)
                ' If the list would run past the CC panel's width, it is shifted left by the
                ' overflow. For example, X=300, width 250 and panel width 500 give an overflow of
                ' 50, so X becomes 250.
                If dgvUsers.Location.X + dgvUsers.Size.Width > pnlCC.Size.Width Then
                    dgvUsers.Location = New Point(dgvUsers.Location.X - ((dgvUsers.Location.X + dgvUsers.Size.Width) - pnlCC.Size.Width), dgvUsers.Location.Y)
                End If
                ' The height is 25 per row for fewer than 5 rows, so 3 rows give 75. From 5 rows
                ' up it is fixed at 110.
                If dgvUsers.RowCount < 5 Then
                    dgvUsers.Height = dgvUsers.RowCount * 25
                Else
                    dgvUsers.Height = 110
                End If
                ' Stores the box the list belongs to and preselects the first suggestion.
                _ctxt = txtb
                dgvUsers(0, 0).Selected = True
                dgvUsers.BringToFront()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When display is True, the height is the photo and line panels. It adds the file-received
    ''' panel when that panel has height and at least one item, and adds the To panel plus another
    ''' line for a sent announcement. When display is False, it sums To, CC, Subject and line for
    ''' mail, or To and line otherwise, plus GetFileHeight. On an exception the error is logged and
    ''' 0 is returned.
    ''' </summary>
    Private Function GetPanelTopHeight(display As Boolean) As Integer
        Try
            Dim iGetHeight As Integer = 0
            If display Then
                iGetHeight = pnlphotocenter.Height + pnlAnnline.Height
                If pnlFileReceived.Height > 0 AndAlso lsvFiles.Items.Count >= 1 Then
                    iGetHeight += pnlFileReceived.Height
                End If
                If _isSentAnnouncement Then
                    iGetHeight += Math.Abs(pnlto.Height) + pnlAnnline.Height
                End If
            Else
                If IsMail() Then
                    iGetHeight = Math.Abs(pnlto.Height) + Math.Abs(pnlCC.Height) + Math.Abs(pnlSubject.Height) + pnlAnnline.Height
                Else
                    iGetHeight = Math.Abs(pnlto.Height) + pnlAnnline.Height
                End If
                iGetHeight += GetFileHeight()
            End If
            GetPanelTopHeight = iGetHeight
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 with no attachments and 30 while every item sits on the first row. It returns 70
    ''' as soon as any item's top is more than 2 pixels down, meaning the items have wrapped onto
    ''' another row.
    ''' </summary>
    Private Function GetFileHeight() As Integer
        Try
            Dim iGetHeight As Integer = 0
            If lsvAttach.Items.Count > 0 Then
                iGetHeight = 30
                For i As Int16 = 0 To lsvAttach.Items.Count - 1
                    If lsvAttach.Items(i).Bounds.Top > 2 Then
                        iGetHeight = 70
                        Exit For
                    End If
                Next
            End If
            GetFileHeight = iGetHeight
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sets the attachment panel height (30 for one item, 80 for several when a scroll bar shows)
    ''' and recomputes pnlTop. The recompute is gated by the view mode, mail or not, and thresholds:
    ''' To or CC at least 55, attachments under 66, top under 134 or 140.
    ''' </summary>
    Private Sub Adjustfilespace()
        Try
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
                    ' In the non-default mail view, an attachment panel at zero height is opened
                    ' to 30 before the top is recomputed.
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
                    ' In the default mail view, the top panel is recomputed here only while it is
                    ' shorter than 134.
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
                    ' In the default non-mail view, the attachment panel is always forced to 30.
                    pnlAttach.Height = 30
                    pnlTop.Height = GetPanelTopHeight(False)
                    If pnlAttach.Height < 66 Then
                        If pnlto.Size.Height >= 55 Then
                            pnlTop.Height = GetPanelTopHeight(False)
                        End If
                    End If
                End If
            End If
            ' A hidden attachment panel still gets the top recomputed.
            If Not pnlAttach.Visible Then
                pnlTop.Height = GetPanelTopHeight(False)
            End If
            If lsvAttach.Items.Count > 1 Then
                ' For two or more attachments, either scroll-bar check on the list's handle being
                ' true grows the panel to 80. The same view-mode branches then repeat, with a 140
                ' threshold for the non-default mail view.
                If (IsHScrollVisible(lsvAttach.Handle) OrElse IsVScrollVisible(lsvAttach.Handle)) Then
                    pnlAttach.Height = 80
                    If Not _defaultView Then
                        If IsMail() Then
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
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies every To and CC label whose text is not the current user's name into txtMailUsers or
    ''' txtCCusers, each followed by ";". It also adds a box for each one, passing False for To and
    ''' True for CC.
    ''' </summary>
    Private Sub ReplyAllUsers()
        Try
            'To
            If FLPanelUsers.Controls.Count > 0 Then
                ' Every control in the panel must be a Label. Any other type throws, is logged,
                ' and stops the copy.
                For Each nlabel As Label In FLPanelUsers.Controls
                    If Not nlabel.Text.Equals(_currentUser.Name) Then
                        If nlabel.Text.Trim.EndsWith(";") Then
                            ' Drops a trailing semicolon from the label itself, so the label text
                            ' is changed in place and ";" is not doubled.
                            nlabel.Text = Mid(nlabel.Text, 1, nlabel.Text.Length - 1)
                        End If
                        txtMailUsers.Text += nlabel.Text & ";"
                        AddMailUserBox(nlabel.Text, False)
                    End If
                Next
            End If
            'CC
            If FLPanelCCUsers.Controls.Count > 0 Then
                For Each clabel As Label In FLPanelCCUsers.Controls
                    If Not clabel.Text.Equals(_currentUser.Name) Then
                        If clabel.Text.Trim.EndsWith(";") Then
                            clabel.Text = Mid(clabel.Text, 1, clabel.Text.Length - 1)
                        End If
                        txtCCusers.Text += clabel.Text & ";"
                        AddMailUserBox(clabel.Text, True)
                    End If
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub tbrReplyMail_Click(sender As Object, e As EventArgs)
        ShowComposeMail(True, False)
    End Sub
#End Region

    ''' <summary>
    ''' Runs the page script "emounicode" on the given HTML and returns its output. The input comes
    ''' back unchanged when there is no document, the script returns nothing, or the call throws,
    ''' and any exception is swallowed.
    ''' </summary>
    Public Function ReplaceEmojiSymbolTounicode(htm As String) As String
        ' Keeps the original input as the return value so it can serve as the fallback.
        ReplaceEmojiSymbolTounicode = htm
        Try
            If Not webrMail.Document Is Nothing Then
                htm = CStr(webrMail.Document.InvokeScript("emounicode", {htm}))
                If String.IsNullOrEmpty(htm) Then
                    htm = ReplaceEmojiSymbolTounicode
                End If
            End If

        Catch ex As Exception

        End Try
        Return htm
    End Function

    ''' <summary>
    ''' Replaces each img in the element's HTML with its title wrapped in colons, so an image titled
    ''' "smile" becomes ":smile:". The result is written back into the element and its InnerHtml is
    ''' returned. On an exception it returns Nothing.
    ''' </summary>
    Public Function ReplaceEmojiImgToSymbol(htm As HtmlElement) As String
        Try
            Dim html As String = htm.InnerHtml
            For Each img As HtmlElement In htm.GetElementsByTagName("img")
                Dim tooltip As String = img.GetAttribute("title")

                ' String replacement swaps every identical copy of this tag at once, so repeated
                ' emoji images all convert in one pass.
                html = html.Replace(img.OuterHtml, ":" & tooltip & ":")
            Next
            htm.InnerHtml = html
            ReplaceEmojiImgToSymbol = htm.InnerHtml
        Catch ex As Exception
        End Try
    End Function
End Class
