' Handles the mail list side of the plugin: searching, first-time setup of the form, theme
' colours, custom painting of each mail row, and opening the compose or display windows that the
' host keeps in its MailCollection. A search swaps the inbox and sent grids for dgvFilterMail and
' reloads rows through LoadMails, and HideFilterMails swaps them back by checking whether
' lblMailSent shows the localised "Sent". RenderCellText draws every row from one string whose
' parts are separated by "<D<". ClickMailToView picks the grid and the sent flag, then passes the
' first cell to ViewMail, which either reuses an open window or creates one. Shared state includes
' _newSearchValue, _filterMonthCount, _unreadmail, _defaultView and the delete icon's opacity
' flag.
Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports BELREDOR.OMDB
Imports BELREDOR.File
Imports BELREDOR.User
Imports System.Threading
Imports System.Globalization
Imports System.IO.IsolatedStorage
Imports System.Web
Imports OM.Packet
Imports System.Drawing.Drawing2D
Imports BELREDOR.Common
Imports NAudio
Imports System.Runtime.InteropServices
Imports System.Windows.Automation

Partial Public Class frmMail
    Inherits Plugin.List
#Region "variable"
#End Region
#Region "controls"
#End Region
#Region "searchMail"

    ''' <summary>
    ''' A non-blank search hides both normal grids, shows an emptied filter grid and loads results
    ''' starting from month page 0. Blank or all-space text only closes the filter grid when it is
    ''' showing.
    ''' </summary>
    Private Sub OnSearchMails(ByVal searchText As String)
        Try
            If String.IsNullOrEmpty(searchText.Trim) = False Then
                dgvFilterMail.Rows.Clear()
                dgvMailInbox.Visible = False
                dgvMailSent.Visible = False
                dgvFilterMail.Visible = True
                ' Remembered so later loads keep using this search; HideFilterMails resets it to
                ' empty.
                _newSearchValue = searchText
                _filterMonthCount = 0
                ' The filter grid comes to the front first and lblHideScrollbar after it, so the
                ' label stays above the grid.
                dgvFilterMail.BringToFront()
                lblHideScrollbar.BringToFront()
                CheckMouseInsideGrid()
                LoadMails(_filterMonthCount, 0, searchText)
            Else
                If dgvFilterMail.Visible Then
                    HideFilterMails()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Outside right-side plugin mode, a search panel at least 40 px tall is shrunk by enabling
    ''' TmrDecrease. In right-side mode the panel stays open, matching OnHideTitle. Filter results
    ''' are cleared in both cases.
    ''' </summary>
    Private Sub HideSearchBox()
        Try
            If _host.IsRightSidePluginEnabled = False Then
                If pnlSearchMail.Height >= 40 Then
                    TmrDecrease.Enabled = True
                End If
            End If
            HideFilterMails()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The search value and text box are always cleared, but the grids are swapped back only when
    ''' the filter grid is showing and _delete is False. When the inbox grid is not visible
    ''' afterwards, focus goes to the sent grid, even if the filter grid is still the one showing.
    ''' </summary>
    Private Sub HideFilterMails()
        Try
            _newSearchValue = String.Empty
            txtSearch.TBox.Text = String.Empty
            If dgvFilterMail.Visible AndAlso _delete = False Then
                dgvFilterMail.Rows.Clear()
                dgvFilterMail.Visible = False
                ' The label text is compared with the localised word, so the check works in any
                ' language ChangeLanguage applied.
                If lblMailSent.Text = ChangeLanguageForText("Sent") Then
                    dgvMailSent.Visible = True
                Else
                    dgvMailInbox.Visible = True
                End If
            End If
            If dgvMailInbox.Visible Then
                dgvMailInbox.Focus()
            Else
                dgvMailSent.Focus()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Form Events"
    ''' <summary>
    ''' Order matters here: the language is set before the tooltips use ChangeLanguageForText, and
    ''' the user and mail paths are set before the first LoadMails. The search panel starts
    ''' collapsed at height 0. Errors are logged and the form stays open.
    ''' </summary>
    Private Sub frmMail_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            pnlSearchMail.Height = 0
            txtSearch.WaterMarkText = "Search Mail"
            AddHandlers()
            _currentUser = UserServices.GetCurrentUser()
            ' A 21 px circular copy of the user's photo, which RenderCellText uses for any row
            ' without its own image.
            currentuserimage = CropToCircle(_host.GetUsersPhoto(UserID(_currentUser.Key), ""), 21)
            dgvMailInbox.Margin = New Padding(20, 5, 40, 5)
            dgvMailInbox.ShowCellToolTips = False
            dgvMailSent.ShowCellToolTips = False
            dgvFilterMail.ShowCellToolTips = False
            _mailSentPath = MAIL_SENT_PATH
            _mailInboxPath = MAIL_INBOX_PATH
            LoadMails(_inboxMonthCount, 0, "")
            ShowMailInbox()
            ' The delete icon starts at half opacity. ClickMailToView sets it back to full once a
            ' mail is opened.
            opacitydeletemail = False
            lblDeleteMail.Image = ChangeOpacity(My.Resources.delete2, 0.5)
            ToolTip1.SetToolTip(lblAddMail, ChangeLanguageForText("New Mail") + " Ctrl+M+N")
            ToolTip1.SetToolTip(lblSearchMail, ChangeLanguageForText("Search") + ChangeLanguageForText("Mail"))
            ToolTip1.SetToolTip(lblDeleteMail, ChangeLanguageForText("Delete") + ChangeLanguageForText("Mail"))
            SetTemplateColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' In right-side plugin mode the title and search icon are hidden, and the search panel is
    ''' opened at 40 px and focused. Otherwise the labels are shown again and the panel height is
    ''' left as it is.
    ''' </summary>
    Private Sub OnHideTitle()
        Try
            If _host.IsRightSidePluginEnabled Then
                lblMail1.Visible = False
                lblSearchMail.Visible = False
                pnlSearchMail.Height = 40
                txtSearch.Focus()
            Else
                lblSearchMail.Visible = True
                lblMail1.Visible = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' SuspendLayout and ResumeLayout sit outside the Try, so layout resumes even if a colour
    ''' assignment throws.
    ''' </summary>
    Private Sub SetTemplateColor()
        SuspendLayout()
        Try
            pnlTop.BackColor = Template.LEFT_BG_COLOR
            pnlSearchMail.BackColor = Template.LEFT_BG_COLOR
            dgvMailSent.BackgroundColor = Template.LEFT_BG_COLOR
            dgvMailSent.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvMailInbox.BackgroundColor = Template.LEFT_BG_COLOR
            dgvMailInbox.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvFilterMail.BackgroundColor = Template.LEFT_BG_COLOR
            dgvFilterMail.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            ' The selection colour matches the background, so the grid's own highlight is
            ' invisible; RenderCellText draws the selection image itself.
            dgvMailSent.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvMailInbox.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvFilterMail.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
            lblMore.BackColor = Template.LEFT_BG_COLOR
            pnlSearch.BackColor = Template.PLUGIN_SEARCH_BOX_BORDER_COLOR
            txtSearch.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.TBox.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.TPanel.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.ForeColor = Template.PLUGIN_SEARCH_BOX_FORE_COLOR
            lblCloseSearch.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            LoadLoadingImages()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ResumeLayout()
    End Sub
    Private Sub LoadLoadingImages()
        Try
            ' Func.GetResourceImage chooses between the two variants of each resource.
            lblMore.Image = Func.GetResourceImage(My.Resources.more, My.Resources.more_g)
            picBottomLoading.Image = Func.GetResourceImage(My.Resources.dots_loading, My.Resources.dots_loading_g)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
#End Region
#Region "Grid Mail"
    ''' <summary>
    ''' TextRenderer with ModifyString writes the shortened text into the string's own buffer. That
    ''' is why a copy is measured rather than the caller's string. The text is then cut just after
    ''' its last "...", so buffer characters past the ellipsis are dropped. For example, if S
    ''' becomes "Jonath...", InStrRev returns 7 and Mid keeps 7+2 = 9 characters. A string with no
    ''' ellipsis is returned whole.
    ''' </summary>
    Private Function CompactString(ByVal MyString As String, ByVal Width As Integer, ByVal Font As Drawing.Font) As String
        Dim S As String = String.Copy(MyString)
        TextRenderer.MeasureText(S, Font, New Size(Width, 0), TextFormatFlags.ModifyString Or TextFormatFlags.WordEllipsis)
        If S.Contains("...") Then
            CompactString = Mid(S, 1, InStrRev(S, "...") + 2)
        Else
            CompactString = S
        End If
    End Function
    ''' <summary>
    ''' Display mail data in grid
    ''' </summary>
    ''' <param name="e">The event data for the DataGridView.CellPainting event.</param>
    Private Sub RenderCellText(ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, ByVal dgv As DataGridView)
        ' The formatted value is split on "<D<": part 0 is the subject, part 1 the name line, part
        ' 2 the date and part 5 the preview line. Parts 3 and 4 are not used for drawing.
        Try
            Dim rfVal As String = e.FormattedValue.ToString()
            Dim Val() As String
            Dim l As Integer = rfVal.Length
            ' Static fonts are created on the first call and then shared by every later call, for
            ' all three grids.
            Static fb As New Font("Segoe UI", 11, FontStyle.Bold)
            Static f1 As New Font("Segoe UI", 11, FontStyle.Regular)
            Static fd As New Font("Segoe UI", 8, FontStyle.Regular)
            Static fc2 As New Font("Segoe UI", 8, FontStyle.Regular)
            Static fsd As New Font("Segoe UI", 9, FontStyle.Regular)
            ' Only &amp; and &nbsp; are decoded for every part; &lt; and &gt; are decoded later
            ' for the subject only.
            Dim data As String = rfVal.Replace("&amp;", "&").Replace("&nbsp;", " ")
            Dim spaceForStar As Integer = 50
            Val = Split(data, "<D<")
            ' The first 50 px are left for the avatar, and the text baseline sits a quarter of the
            ' way down the cell. For example, a cell at Y=100 that is 80 px high gives pt.Y = 120.
            Dim pt As New Point(e.CellBounds.X + spaceForStar, e.CellBounds.Y + (e.CellBounds.Height / 4))
            Dim pt4 As Point = New Point(pt.X + 20, pt.Y - 12)
            Dim sizeSubject As Size
            'For name
            sizeSubject = TextRenderer.MeasureText(Val(1), f1)
            'For date
            Dim dt As Date
            Dim d As String
            ' If part 2 is not a date, dt keeps its default date, so the day difference below is
            ' non-zero and the else branch shows the raw text before its first space.
            If IsDate(Val(2)) Then
                dt = ConvertDateString(Val(2))
            End If
            ' Mail from today shows only the time; older mail shows the date. The x position is
            ' measured back from the grid's right edge and moved 20 px further left when the rows
            ' are taller than the grid, which is when a vertical scrollbar takes space. For
            ' example, a 400 px grid that scrolls puts today's time at 325 and an older date at
            ' 320.
            If DateDiff(DateInterval.Day, Now.Date, dt.Date) = 0 Then
                d = dt.ToString("hh:mm tt", CultureInfo.InvariantCulture)
                If dgv.Height < dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible) Then
                    pt4 = New Point(dgv.Width - 75, pt.Y - 12)
                Else
                    pt4 = New Point(dgv.Width - 55, pt.Y - 12)
                End If
            Else
                If IsDate(Val(2)) Then
                    ' Converting a Date to String in VB leaves out a midnight time, so only the
                    ' date is shown.
                    d = dt.Date
                Else
                    d = Split(Val(2), " ")(0)
                End If
                If dgv.Height < dgv.Rows.GetRowsHeight(DataGridViewElementStates.Visible) Then
                    pt4 = New Point(dgv.Width - 80, pt.Y - 12)
                Else
                    pt4 = New Point(dgv.Width - 60, pt.Y - 12)
                End If
            End If
            ' The hover image is drawn first and the selection image after it, so a selected row
            ' shows the selection look.
            If DirectCast(dgv(0, e.RowIndex), MailTextAndImageCell).mrow Then
                e.Graphics.DrawImage(IIf(Template.IS_DARK_THEME, My.Resources.bg3_1, My.Resources.bg_mouse), New Rectangle(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width - 1, e.CellBounds.Height))
            End If
            If dgv.Rows(e.RowIndex).Selected = True Then
                e.Graphics.DrawImage(IIf(Template.IS_DARK_THEME, My.Resources.bg3, My.Resources.bg), New Rectangle(e.CellBounds.X, e.CellBounds.Y, e.CellBounds.Width - 1, e.CellBounds.Height))
            End If
            ' The avatar is assigned lazily on first paint and then kept on the cell.
            If DirectCast(dgv(0, e.RowIndex), MailTextAndImageCell).Image Is Nothing Then
                DirectCast(dgv(0, e.RowIndex), MailTextAndImageCell).Image = currentuserimage
            End If
            e.Graphics.DrawImageUnscaled(DirectCast(dgv(0, e.RowIndex), MailTextAndImageCell).Image, e.CellBounds.X + 7, e.CellBounds.Y + 8)

            ' The paperclip is placed 60 px past the subject's measured width. That width is
            ' measured from the cell's raw Value with the same "No Subject" fallback that is drawn
            ' later, so the icon lines up with the drawn subject.
            If Not String.IsNullOrEmpty(DirectCast(dgv(0, e.RowIndex), MailTextAndImageCell).file) Then
                Dim Val2() As String
                Val2 = Split(dgv(0, e.RowIndex).Value, "<D<")
                Static fontSubject As New Font("Segoe UI", 11, FontStyle.Regular)
                If String.IsNullOrEmpty(Val2(0).Trim) Then Val2(0) = "No Subject"
                Dim sizeattchsub As Size = TextRenderer.MeasureText(Val2(0), fontSubject)
                e.Graphics.DrawImageUnscaled(My.Resources.attachment, e.CellBounds.X + sizeattchsub.Width + 60, e.CellBounds.Y + 22)
            End If
            TextRenderer.DrawText(e.Graphics, d, fd, pt4, ColorTranslator.FromHtml("#b1b1ae"))
            ' After the date is drawn, pt4 is reused for the name line, 12 px above the baseline.
            pt4 = New Point(pt.X, pt.Y - 12)
            ' The name may use three quarters of the cell width minus its start and 30 px. For
            ' example, a 400 px cell at X=0 gives 300 - 50 - 30 = 220 px before CompactString adds
            ' an ellipsis.
            Dim spaceForDateandFile As Integer = e.CellBounds.Width / 4 * 3 - pt.X - 30
            Dim newString As String = CompactString(Val(1), spaceForDateandFile, fsd)
            ' Unread rows (mbold) draw the name in FORE_COLOR and read rows in PLUGIN_FORE_COLOR4.
            ' Both branches measure with the regular 11 pt font to place the subject line below.
            If DirectCast(dgv(0, e.RowIndex), MailTextAndImageCell).mbold Then
                TextRenderer.DrawText(e.Graphics, newString, fsd, pt4, Template.FORE_COLOR, Color.Transparent, TextFormatFlags.WordBreak)
                sizeSubject = TextRenderer.MeasureText(newString, f1)
            Else
                TextRenderer.DrawText(e.Graphics, newString, fsd, pt4, Template.PLUGIN_FORE_COLOR4, Color.Transparent, TextFormatFlags.WordBreak)
                sizeSubject = TextRenderer.MeasureText(newString, f1)
            End If
            ' High-priority mail gets the priority icon, and its subject is pushed 12 px right to
            ' clear the icon.
            If DirectCast(dgv(0, e.RowIndex), MailTextAndImageCell).priority = "H" Then
                pt4 = New Point(pt.X + 7, pt.Y + sizeSubject.Height - 15)
                e.Graphics.DrawImageUnscaled(My.Resources.Priority, pt4)
                pt4 = New Point(pt.X + 12, pt.Y + sizeSubject.Height - 19)
            Else
                pt4 = New Point(pt.X, pt.Y + sizeSubject.Height - 19)
            End If
            ' &lt; and &gt; are decoded only after the blank check, so the fallback text is not
            ' affected by them.
            If Val(0).Trim = "" Then Val(0) = "No Subject"
            Val(0) = Replace(Val(0), "&lt;", "<")
            Val(0) = Replace(Val(0), "&gt;", ">")
            ' Unread mail draws a bold subject with an orange preview line. Read mail uses a
            ' regular subject and theme colours, with the preview moved 2 px right. Each preview
            ' is held to a 27 px high box that runs to 20 px short of the grid's right edge.
            If DirectCast(dgv(0, e.RowIndex), MailTextAndImageCell).mbold Then
                TextRenderer.DrawText(e.Graphics, Val(0).Trim, fb, pt4, Template.FORE_COLOR, Color.Transparent, TextFormatFlags.WordBreak)
                sizeSubject = TextRenderer.MeasureText(Val(0), f1)
                Dim rectangleb As New Rectangle(pt.X, pt.Y + sizeSubject.Height + 1, dgv.Width - pt.X - 20, 27)
                TextRenderer.DrawText(e.Graphics, Val(5).Trim, fc2, rectangleb, ColorTranslator.FromHtml("#ff6600"), Color.Transparent, TextFormatFlags.WordBreak)
            Else
                TextRenderer.DrawText(e.Graphics, Val(0).Trim, f1, pt4, Template.PLUGIN_FORE_COLOR2, Color.Transparent, TextFormatFlags.WordBreak)
                sizeSubject = TextRenderer.MeasureText(Val(0).Trim, f1)
                Dim rectangle1 As New Rectangle(pt.X + 2, pt.Y + sizeSubject.Height + 1, dgv.Width - pt.X - 20, 27)
                TextRenderer.DrawText(e.Graphics, Val(5).Trim, fc2, rectangle1, Template.PLUGIN_FORE_COLOR3, Color.Transparent, TextFormatFlags.WordBreak)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "mail central"

    ''' <summary>
    ''' Only one compose window exists, under the key "NewMail". If it is already open it is brought
    ''' forward: through its own SetMeActive in the non-default view, or SetDetailActiveWindow in
    ''' the default view. Otherwise a new frmMailCompose is created and shown.
    ''' </summary>
    Private Sub AddMail()
        Try
            Dim frm As Object
            Dim KKey As String = "NewMail"
            If _host.MailCollection.ContainsKey(KKey) Then
                If _defaultView = False Then
                    SetActiveWindow(KKey)
                Else
                    frm = _host.MailCollection()(KKey)
                    SetDetailActiveWindow(KKey)
                End If
            Else
                frm = New frmMailCompose()
                ShowDetailScreen(frm, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' frm is declared as Object, so SetMeActive is resolved by late binding when it runs. Any form
    ''' stored in MailCollection must therefore have that method.
    ''' </summary>
    Private Sub SetActiveWindow(ByVal kkey As String)
        Try
            Dim frm As Object
            frm = _host.MailCollection()(kkey)
            If frm IsNot Nothing Then
                frm.SetMeActive()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' View mail in frmMailDisplay window.
    ''' </summary>
    ''' <param name="rowcell">DataGridView Cell</param>
    Private Sub ViewMail(ByVal rowcell As MailTextAndImageCell, ByVal msent As Boolean, ByVal openinnewtab As Boolean, Optional ByVal reply As Boolean = False, Optional ByVal replyall As Boolean = False, Optional ByVal forward As Boolean = False, Optional ByVal print As Boolean = False)
        Try
            Dim KeyMe As String = String.Format("M_{0}", rowcell.Tag)

            '-- if mail detail windows is open
            If _host.MailCollection.ContainsKey(KeyMe) Then
                If _defaultView = False Then
                    SetActiveWindow(KeyMe)
                Else
                    Dim frM1 As frmMailDisplay = TryCast(_host.MailCollection.Item(KeyMe), frmMailDisplay)
                    If frM1 IsNot Nothing Then
                        If reply Then
                            frM1.mnuReply.PerformClick()
                        ElseIf replyall Then
                            frM1.mnuReplyAll.PerformClick()
                        ElseIf forward Then
                            frM1.mnuForward.PerformClick()
                        ElseIf print Then
                            frM1.mnuPrint.PerformClick()
                        End If
                    End If
                    SetDetailActiveWindow(KeyMe)
                End If
                Exit Sub
            Else
                If openinnewtab = False Then

                    'Check any mail is open for edit
                    Dim ky As String = String.Empty
                    For Each kk In _host.MailCollection.Keys
                        ' The key "M" is skipped in the search for a window to reuse.
                        If Not kk.ToString.Equals("M") Then
                            Dim oldmaildisplay As frmMailDisplay = TryCast(_host.MailCollection()(kk), frmMailDisplay)
                            If oldmaildisplay IsNot Nothing Then
                                ' A window can be reused only if it is not the compose window, not
                                ' a reply and not a separate tab, and it is either not being
                                ' edited or already shows this mail.
                                If Not oldmaildisplay.Key = "NewMail" AndAlso oldmaildisplay._replymail = False AndAlso oldmaildisplay._newtab = False Then
                                    If oldmaildisplay.EditMail = False OrElse oldmaildisplay.Key.Equals(KeyMe) Then
                                        ' ky holds the key read before EditValues runs, and that
                                        ' is what EditDetailScreen receives. Activation then uses
                                        ' KeyMe.
                                        ky = oldmaildisplay.Key
                                        oldmaildisplay.EditValues(rowcell.Tag, rowcell.tablename, msent)
                                        EditDetailScreen(ky, oldmaildisplay)
                                        SetDetailActiveWindow(KeyMe)
                                        oldmaildisplay.DisplayMail(rowcell.Tag, rowcell.tablename, msent)
                                        If reply Then
                                            oldmaildisplay.mnuReply.PerformClick()
                                        ElseIf replyall Then
                                            oldmaildisplay.mnuReplyAll.PerformClick()
                                        ElseIf forward Then
                                            oldmaildisplay.mnuForward.PerformClick()
                                        ElseIf print Then
                                            oldmaildisplay.mnuPrint.PerformClick()
                                        End If
                                        ' Only the first window that qualifies is reused; the
                                        ' method returns before a new window is created.
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' For a new window, the requested action is passed as a flag that the display form
                ' acts on, rather than by clicking a menu.
                Dim frM As New frmMailDisplay(rowcell.Tag, rowcell.tablename, msent, openinnewtab)
                If reply Then
                    frM.ReplyClick = True
                ElseIf replyall Then
                    frM.ReplyAllClick = True
                ElseIf forward Then
                    frM.ForwardClick = True
                ElseIf print Then
                    frM.PrintClick = True
                End If
                frM.TopMost = True
                ShowDetailScreen(frM, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Call ViewMail with mail content and display it
    ''' </summary>
    ''' <param name="row">Selected row in DataGrid</param>
    Public Sub ClickMailToView(ByVal row As Int32, ByVal dgv As DataGridView, ByVal newtab As Boolean, Optional ByVal reply As Boolean = False, Optional ByVal replyall As Boolean = False, Optional ByVal forward As Boolean = False, Optional ByVal print As Boolean = False)
        Try
            If row < 0 Then Exit Sub
            opacitydeletemail = True
            lblDeleteMail.Image = ChangeOpacity(My.Resources.delete2, 1)
            mnuSelectAll.Text = ChangeLanguageForText("Select All")
            If dgvFilterMail.Visible Then
                If lblMailSent.Text = ChangeLanguageForText("Sent") Then
                    ViewMail(dgvFilterMail(0, row), True, newtab, reply, replyall, forward, print)
                Else
                    ViewMail(dgvFilterMail(0, row), False, newtab, reply, replyall, forward, print)
                End If
            Else
                If lblMailSent.Text = ChangeLanguageForText("Sent") Then
                    ViewMail(dgvMailSent(0, row), True, newtab, reply, replyall, forward, print)
                Else
                    ViewMail(dgvMailInbox(0, row), False, newtab, reply, replyall, forward, print)
                    ' _unreadmail holds IDs, each followed by a semicolon. A semicolon is added in
                    ' front, the ID with its surrounding semicolons is replaced by one, and the
                    ' added semicolon is removed. For example, "12;34;" with Tag 12 becomes ";34;"
                    ' and then "34;", and "12;" becomes "".
                    If _unreadmail IsNot Nothing Then _unreadmail = Mid(Replace(";" & _unreadmail, ";" & dgvMailInbox(0, row).Tag & ";", ";"), 2)
                    DBHelper.OMLOGDB.UpdateReadMail(DirectCast(dgvMailInbox(0, row), MailTextAndImageCell).tablename, dgvMailInbox(0, row).Tag)
                    Static mailreadfont As New Font("Microsoft Sans Serif", 8, FontStyle.Regular)
                    ' When the last unread ID is removed, the mail alert and the tray icon are
                    ' cleared. A list that is Nothing leaves both untouched.
                    If _unreadmail IsNot Nothing Then
                        If _unreadmail = "" Then
                            RemoveAlertIcon("Mail")
                            RemoveSystemTrayIcon()
                        End If
                    End If
                    DirectCast(dgvMailInbox(0, row), MailTextAndImageCell).mbold = False
                End If
            End If
            ' Focus goes back to the grid that was passed in, not the one used to choose the mail.
            dgv.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The active grid's selection is always cleared first. Then the first row whose first-cell Tag
    ''' matches messageID is selected, or no row if none matches.
    ''' </summary>
    Private Sub SelectMailRow(ByVal messageID As String)
        Try
            Dim Row As DataGridViewRow
            Dim activegrid As DataGridView = GetActiveGrid()
            Row = (From currRow As DataGridViewRow In activegrid.Rows Where CStr(currRow.Cells(0).Tag).Equals(messageID)).FirstOrDefault
            activegrid.ClearSelection()
            If Not Row Is Nothing Then
                Row.Selected = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Counts matching rows in the active grid. Any exception is logged and the function returns
    ''' False, because f is never set.
    ''' </summary>
    Public Function CheckMailExists(ByVal messageID As String) As Boolean
        Dim f As Boolean
        Try
            Dim Row As Integer = (From currRow As DataGridViewRow In GetActiveGrid.Rows Where CStr(currRow.Cells(0).Tag).Equals(messageID)).Count
            If Row > 0 Then
                f = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return f
    End Function


#End Region

End Class
