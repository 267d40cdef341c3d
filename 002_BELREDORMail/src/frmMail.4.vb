' Keeps the mail list plugin's three grids (inbox, sent and search results) in step with the
' search box, and draws each grid row as a mail card. Loading and theming prepare the grids, the
' user's avatar and the icons before the first inbox load. Opening a row routes through
' ClickMailToView into ViewMail, which finds, reuses or creates a display window in the host's
' MailCollection. Shared state is the search value and month counter, _defaultView, the semicolon
' list in _unreadmail, and the text of lblMailSent, which decides whether rows are treated as sent
' or inbox mail.
Imports BELREDOR.Common

Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' Non-blank text swaps the inbox and sent grids for the filter grid, resets the filter month
    ''' counter to 0 and loads matching mail. Blank or whitespace-only text closes an open filter
    ''' view instead. searchText cannot be Nothing, because Trim is called before the check; a
    ''' Nothing value raises an error that the Catch only logs.
    ''' </summary>
    Private Sub OnSearchMails(ByVal searchText As String)
        Try

            If Not String.IsNullOrEmpty(searchText.Trim) Then
                ' Old results are cleared before loading so a new search never shows rows from the
                ' previous one.
                dgvFilterMail.Rows.Clear()
                dgvMailInbox.Visible = False
                dgvMailSent.Visible = False
                dgvFilterMail.Visible = True
                _newSearchValue = searchText
                _filterMonthCount = 0
                ' The grid is brought forward first and the label second, so lblHideScrollbar
                ' stays layered above the newly fronted grid.
                dgvFilterMail.BringToFront()
                lblHideScrollbar.BringToFront()
                CheckMouseInsideGrid()
                ' Each new search starts from filter month 0 and passes the search text, where the
                ' initial inbox load passes an empty string.
                LoadMails(_filterMonthCount, 0, searchText)
            Else
                ' Only an open filter view is dismissed, so clearing an already empty box while
                ' inbox or sent is showing changes nothing.
                If dgvFilterMail.Visible Then
                    HideFilterMails()
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the collapse timer only when right-side plugin mode is off and the panel is open,
    ''' meaning 40 or more high. In right-side mode OnHideTitle pins the panel at 40, so it stays
    ''' open there.
    ''' </summary>
    Private Sub HideSearchBox()
        Try

            'If the search box is visible then collapse it.
            If _host.IsRightSidePluginEnabled = False AndAlso pnlSearchMail.Height >= 40 Then
                'hide search box
                TmrDecrease.Enabled = True
            End If
            ' The search is cleared and the normal grid restored even when the panel itself is not
            ' collapsed.
            HideFilterMails()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the stored search value and the box, then swaps the filter grid back to sent or inbox
    ''' unless _delete is set. While _delete is set the filter grid stays visible, and focus then
    ''' goes to dgvMailSent whenever the inbox grid is hidden.
    ''' </summary>
    Private Sub HideFilterMails()
        Try
            _newSearchValue = String.Empty
            txtSearch.tbox.Text = String.Empty
            If dgvFilterMail.Visible AndAlso Not _delete Then
                dgvFilterMail.Rows.Clear()
                dgvFilterMail.Visible = False
                ' Comparing the label with the translated word "Sent" is how this form knows which
                ' list is active; ClickMailToView uses the same test.
                If lblMailSent.Text = ModCommon.ChangeLanguageForText("Sent") Then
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

    ''' <summary>
    ''' Setup order matters: the user photo is loaded before the first LoadMails so painted rows can
    ''' fall back to it. The mail paths are set before loading, and theming runs before the slim
    ''' scroll bars are created.
    ''' </summary>
    Private Sub frmMail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ChangeLanguage()
            ' The search panel starts collapsed; HideSearchBox treats a height of 40 or more as
            ' open.
            pnlSearchMail.Height = 0
            txtSearch.WaterMarkText = "Search Mail"
            AddHandlers()
            _currentUser = User.UserServices.GetCurrentUser()
            ' The circular crop of the current user's photo becomes currentuserimage, which
            ' RenderCellText assigns to any row cell that has no image of its own.
            currentuserimage = BELREDOR.Common.Modcommon.CropToCircle(_host.GetUsersPhoto(ModCommon.UserID(_currentUser.Key), ""), 21)
            dgvMailInbox.Margin = New Padding(20, 5, 40, 5)
            dgvMailInbox.ShowCellToolTips = False
            dgvMailSent.ShowCellToolTips = False
            dgvFilterMail.ShowCellToolTips = False
            _mailSentPath = ModCommon.MAIL_SENT_PATH
            _mailInboxPath = ModCommon.MAIL_INBOX_PATH
            ' The first load uses the inbox month counter, 0 and no search text, and then the
            ' inbox is shown.
            LoadMails(_inboxMonthCount, 0, "")
            ShowMailInbox()
            ' The delete icon starts at half opacity with the flag off; ClickMailToView sets it to
            ' full opacity and the flag on once a mail is opened.
            opacitydeletemail = False
            lblDeleteMail.Image = BELREDOR.Common.Modcommon.ChangeOpacity(My.Resources.delete2, 0.5)
            ToolTip1.SetToolTip(lblAddMail, ModCommon.ChangeLanguageForText("New Mail") & " Ctrl+M+N")
            ToolTip1.SetToolTip(lblSearchMail, ModCommon.ChangeLanguageForText("Search") & ModCommon.ChangeLanguageForText("Mail"))
            ToolTip1.SetToolTip(lblDeleteMail, ModCommon.ChangeLanguageForText("Delete") & ModCommon.ChangeLanguageForText("Mail"))
            SetTemplateColor()
            InitSlimScrollBars()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In right-side plugin mode the title and search button are hidden, and the search panel is
    ''' forced open at 40 with the cursor in the box. Otherwise only the title and button are shown
    ''' again and the panel height is left alone.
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
    ''' ResumeLayout sits after the Try block, so layout resumes even when one of the colour steps
    ''' throws and is logged.
    ''' </summary>
    Private Sub SetTemplateColor()
        Me.SuspendLayout()
        Try

            pnlTop.BackColor = Template.LEFT_BG_COLOR
            pnlSearchMail.BackColor = Template.LEFT_BG_COLOR
            dgvMailSent.BackgroundColor = Template.LEFT_BG_COLOR
            dgvMailSent.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvMailInbox.BackgroundColor = Template.LEFT_BG_COLOR
            dgvMailInbox.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            dgvFilterMail.BackgroundColor = Template.LEFT_BG_COLOR
            dgvFilterMail.DefaultCellStyle.BackColor = Template.LEFT_BG_COLOR
            ' Selection colour equals the background, so default grid highlighting is invisible;
            ' RenderCellText shows selection with its own card colours instead.
            dgvMailSent.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvMailInbox.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            dgvFilterMail.DefaultCellStyle.SelectionBackColor = Template.LEFT_BG_COLOR
            lblHideScrollbar.BackColor = Template.LEFT_BG_COLOR
            lblMore.BackColor = Template.LEFT_BG_COLOR
            pnlSearch.BackColor = Template.PLUGIN_SEARCH_BOX_BORDER_COLOR
            txtSearch.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.tbox.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.tpanel.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            txtSearch.ForeColor = Template.PLUGIN_SEARCH_BOX_FORE_COLOR
            lblCloseSearch.BackColor = Template.PLUGIN_SEARCH_BOX_COLOR
            ' The loading images and scroll bar theme are refreshed here, so every call to
            ' SetTemplateColor re-applies them with the colours.
            LoadLoadingImages()
            ApplySlimScrollBarTheme()

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Each image is picked by Func.GetResourceImage from a pair of resource variants, and any
    ''' failure is only logged, leaving the previous image in place.
    ''' </summary>
    Private Sub LoadLoadingImages()
        Try

            lblMore.Image = Func.GetResourceImage(My.Resources.more, My.Resources.more_g)
            picBottomLoading.Image = Func.GetResourceImage(My.Resources.dots_loading, My.Resources.dots_loading_g)

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#Region " Custom Renderer "

    ' Redraws each cell as a rounded "card" with a round avatar, sender,
    ' subject, preview and date. Unread rows get a bold sender and subject
    ' and an accent-coloured date.
    Private Sub RenderCellText(e As System.Windows.Forms.DataGridViewCellPaintingEventArgs, dgv As System.Windows.Forms.DataGridView)
        Try
            ' The whole card comes from the row's column-0 cell, whichever cell is painting; rows
            ' whose first cell is not a MailTextAndImageCell are not drawn here.
            Dim mtac As MailTextAndImageCell = TryCast(dgv.Item(0, e.RowIndex), MailTextAndImageCell)
            If mtac Is Nothing Then Return

            ' The cell text holds the fields separated by _delimiter: 0 is the subject, 1 the
            ' sender, 2 the date and 5 the preview body. Any field past the end of the array stays
            ' empty. &amp; and &nbsp; are decoded before splitting.
            Dim splitval As String() = Split(e.FormattedValue.ToString.Replace("&amp;", "&").Replace("&nbsp;", " "), _delimiter)
            Dim subject As String = String.Empty
            Dim fromname As String = String.Empty
            Dim mdatesent As String = String.Empty
            Dim body As String = String.Empty

            ' With fewer fields the missing ones stay empty; for example, a value that splits into
            ' three fields gives a subject, sender and date but no preview.
            If splitval.Length > 0 Then subject = splitval(0).Trim
            If splitval.Length > 1 Then fromname = splitval(1).Trim
            If splitval.Length > 2 Then mdatesent = splitval(2)
            If splitval.Length > 5 Then body = splitval(5).Trim

            'remove &lt; and &gt; html encoded characters for subject
            subject = subject.Replace("&lt;", "<").Replace("&gt;", ">")
            If subject.Length = 0 Then subject = "No Subject"

            ' The cell is first filled with the panel colour so the gaps around the rounded card
            ' match the grid background.
            Using br As SolidBrush = New SolidBrush(Template.LEFT_BG_COLOR)
                e.Graphics.FillRectangle(br, e.CellBounds)
            End Using

            ' The card is inset horizontally by the two constants and by 4 px top and bottom; an
            ' 80-high cell gives a 72-high card starting 4 px down.
            Dim cardBounds As Rectangle = New Rectangle(e.CellBounds.X + CARD_INSET_LEFT, e.CellBounds.Y + 4, e.CellBounds.Width - CARD_INSET_LEFT - CARD_INSET_RIGHT, e.CellBounds.Height - 8)
            ' Cells too small for a card (under 80 wide or 40 high) keep only the background fill.
            If cardBounds.Width < 80 OrElse cardBounds.Height < 40 Then Return

            Dim isUnread As Boolean = False
            ' mbold is turned into text and parsed, so anything other than a Boolean-like value
            ' leaves the row drawn as read.
            Boolean.TryParse(Convert.ToString(mtac.mbold), isUnread)

            Dim cardBack As Color = MailCardStyle.CardBackColor
            Dim cardBorder As Color = MailCardStyle.CardBorderColor

            ' Selection wins over hover; when mrow is true on an unselected row the hover colours
            ' apply.
            If dgv.Rows(e.RowIndex).Selected Then
                cardBack = MailCardStyle.CardSelectedBackColor
                cardBorder = MailCardStyle.CardSelectedBorderColor
            ElseIf mtac.mrow Then
                cardBack = MailCardStyle.CardHoverBackColor
                cardBorder = MailCardStyle.CardHoverBorderColor
            End If

            Using br As SolidBrush = New SolidBrush(cardBack)
                GraphicsHelper.FillRoundedRectangle(e.Graphics, cardBounds, br, 6)
            End Using

            ' Anti-aliasing is switched on only for the card shapes and restored before text and
            ' images are drawn.
            Dim priorSmoothing As Drawing2D.SmoothingMode = e.Graphics.SmoothingMode
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' Unread accent: a thin bar along the card's left edge. The rounded
            ' clip keeps it inside the card corners. Read rows are untouched.
            If isUnread Then
                ' Saving and restoring the graphics state removes the rounded clip again, so later
                ' drawing is not cut to the card.
                Dim gst As Drawing2D.GraphicsState = e.Graphics.Save()
                Using r As Drawing2D.GraphicsPath = GraphicsHelper.RoundedRectangle(cardBounds, 6)
                    e.Graphics.SetClip(r, Drawing2D.CombineMode.Intersect)
                    Using br As SolidBrush = New SolidBrush(MailCardStyle.UnreadAccentColor)
                        e.Graphics.FillRectangle(br, cardBounds.X, cardBounds.Y, 3, cardBounds.Height)
                    End Using
                End Using
                e.Graphics.Restore(gst)
            End If

            Using p As Pen = New Pen(cardBorder)
                ' The border path is 1 px smaller so its right and bottom strokes land inside the
                ' card bounds.
                Using r As Drawing2D.GraphicsPath = GraphicsHelper.RoundedRectangle(New Rectangle(cardBounds.X, cardBounds.Y, cardBounds.Width - 1, cardBounds.Height - 1), 6)
                    e.Graphics.DrawPath(p, r)
                End Using
            End Using

            e.Graphics.SmoothingMode = priorSmoothing

            ' The fallback avatar is stored into the cell, so later repaints find an image already
            ' set.
            If mtac.Image Is Nothing AndAlso currentuserimage IsNot Nothing Then
                mtac.Image = currentuserimage
            End If

            Dim avatarSize As Integer = AVATAR_SIZE
            ' The avatar is centred vertically: a 72-high card with a 32 px avatar puts its top 20
            ' px below the card top.
            Dim avatarBounds As Rectangle = New Rectangle(
                cardBounds.X + 10,
                cardBounds.Y + (cardBounds.Height - avatarSize) \ 2,
                avatarSize,
                avatarSize)

            If mtac.Image IsNot Nothing Then
                Dim ii As Drawing2D.InterpolationMode = e.Graphics.InterpolationMode
                e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                e.Graphics.DrawImage(mtac.Image, avatarBounds)
                e.Graphics.InterpolationMode = ii
            End If

            ' Text runs from 9 px right of the avatar to 10 px inside the card's right edge; if
            ' that leaves no width, nothing more is drawn.
            Dim textLeft As Integer = avatarBounds.Right + 9
            Dim textRight As Integer = cardBounds.Right - 10
            If textRight <= textLeft Then Return

            Dim textFlags As TextFormatFlags = TextFormatFlags.EndEllipsis _
                Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine _
                Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding

            ' The date is measured and right-aligned at textRight on the first line (6 px down, 18
            ' high); unread mail shows it in the accent colour.
            Dim dateText As String = FormatMailDate(mdatesent)
            Dim dateWidth As Integer = 0
            If dateText.Length > 0 Then
                dateWidth = TextRenderer.MeasureText(e.Graphics, dateText, _cardDateFont, New Size(120, 0), textFlags).Width
                Dim dateRect As Rectangle = New Rectangle(textRight - dateWidth, cardBounds.Y + 6, dateWidth, 18)
                TextRenderer.DrawText(e.Graphics, dateText, _cardDateFont, dateRect, If(isUnread, MailCardStyle.UnreadAccentColor, MailCardStyle.MetaColor), Color.Transparent, textFlags)
            End If

            ' The sender gets the rest of the first line less an 8 px gap: textLeft 50, textRight
            ' 300 and a 60-wide date give 300 - 60 - 50 - 8 = 182.
            Dim senderWidth As Integer = textRight - dateWidth - textLeft
            If dateWidth > 0 Then senderWidth -= 8
            If senderWidth > 0 Then
                Dim senderRect As Rectangle = New Rectangle(textLeft, cardBounds.Y + 6, senderWidth, 18)
                TextRenderer.DrawText(e.Graphics, fromname, If(isUnread, _cardSenderBoldFont, _cardSenderFont), senderRect, If(isUnread, MailCardStyle.SenderUnreadColor, MailCardStyle.SenderColor), Color.Transparent, textFlags)
            End If

            ' High-priority mail gets a small badge before the subject.
            Dim subjectLeft As Integer = textLeft
            ' Convert.ToString turns a Nothing priority into an empty string, so only "H" or "h"
            ' draws the badge.
            If String.Equals(Convert.ToString(mtac.priority), "H", StringComparison.OrdinalIgnoreCase) Then
                ' The subject is shifted by the returned width, 20 after a badge or 0 if drawing
                ' it failed.
                subjectLeft += DrawPriorityMark(e.Graphics, subjectLeft, cardBounds.Y + 25, 19)
            End If

            If textRight > subjectLeft Then
                Dim subjectRect As Rectangle = New Rectangle(subjectLeft, cardBounds.Y + 25, textRight - subjectLeft, 19)
                TextRenderer.DrawText(e.Graphics, subject, If(isUnread, _cardSubjectBoldFont, _cardSubjectFont), subjectRect, If(isUnread, MailCardStyle.SubjectUnreadColor, MailCardStyle.SubjectColor), Color.Transparent, textFlags)
            End If

            ' Room for the attachment icon, its width plus 6 px, is reserved only when the cell
            ' has a file value and the icon is loaded.
            Dim attachmentSectionWidth As Integer = 0
            If Not String.IsNullOrEmpty(mtac.file) AndAlso _icoAttachment IsNot Nothing Then
                attachmentSectionWidth = _icoAttachment.Width + 6
            End If

            If textRight - attachmentSectionWidth > textLeft Then
                ' The preview is the third line, 44 px below the card top and 17 high, ending
                ' where the attachment room begins.
                Dim previewRect As Rectangle = New Rectangle(textLeft, cardBounds.Y + 44, textRight - attachmentSectionWidth - textLeft, 17)
                TextRenderer.DrawText(e.Graphics, body, _cardPreviewFont, previewRect, MailCardStyle.PreviewColor, Color.Transparent, textFlags)
            End If

            If attachmentSectionWidth > 0 Then
                ' The icon sits flush with textRight and is centred in the 17 px preview line.
                e.Graphics.DrawImageUnscaled(_icoAttachment, textRight - _icoAttachment.Width, cardBounds.Y + 44 + (17 - _icoAttachment.Height) \ 2)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Centres a rounded badge of PRIORITY_BADGE_SIZE in the given line, fills it, then draws a
    ''' tapered bar and a dot at fixed offsets inside it. It returns a fixed 20 px advance whatever
    ''' the badge size, or 0 when drawing throws. Example: a 19-high line and a 13 px badge put the
    ''' badge top 3 px below lineTop.
    ''' </summary>
    Private Function DrawPriorityMark(g As Graphics, x As Integer, lineTop As Integer, lineHeight As Integer) As Integer
        Try
            Dim top As Integer = lineTop + (lineHeight - PRIORITY_BADGE_SIZE) \ 2
            Dim badgeRect As Rectangle = New Rectangle(x, top, PRIORITY_BADGE_SIZE, PRIORITY_BADGE_SIZE)

            Dim priorSmoothing As Drawing2D.SmoothingMode = g.SmoothingMode
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            Using br As SolidBrush = New SolidBrush(MailCardStyle.PriorityColor)
                GraphicsHelper.FillRoundedRectangle(g, badgeRect, br, 4)
            End Using

            Using br As SolidBrush = New SolidBrush(MailCardStyle.PriorityGlyphColor)
                Dim pts(3) As PointF
                pts(0) = New PointF(badgeRect.X + 6.1F, badgeRect.Y + 3.2F)
                pts(1) = New PointF(badgeRect.X + 7.9F, badgeRect.Y + 3.2F)
                pts(2) = New PointF(badgeRect.X + 7.7F, badgeRect.Y + 8.4F)
                pts(3) = New PointF(badgeRect.X + 6.3F, badgeRect.Y + 8.4F)
                g.FillPolygon(br, pts)
                g.FillEllipse(br, badgeRect.X + 5.9F, badgeRect.Y + 9.4F, 2.3F, 2.3F)
            End Using

            g.SmoothingMode = priorSmoothing
            Return 20
        Catch ex As Exception
            Func.LogData(ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string for empty input or on any exception. A parseable date from today
    ''' gives an invariant 12-hour time such as "02:05 PM", and any other parseable date gives the
    ''' current culture's short date. Text that is not a date is cut at its first space, so
    ''' "Yesterday 10:00" becomes "Yesterday".
    ''' </summary>
    Private Function FormatMailDate(value As String) As String
        Try
            If String.IsNullOrEmpty(value) Then Return String.Empty

            If IsDate(value) Then
                Dim [cdate] As Date = BELREDOR.Common.Modcommon.ConvertDateString(value)
                ' A day difference of 0 means the same calendar day, whatever the time of day.
                If DateDiff(DateInterval.Day, Now.Date, [cdate].Date) = 0 Then
                    Return [cdate].ToString("hh:mm tt", Globalization.CultureInfo.InvariantCulture)
                End If
                Return [cdate].Date.ToShortDateString
            End If

            Dim idx = InStr(value, " ")
            ' idx > 1 keeps a value that starts with a space, or has no space, unchanged.
            If idx > 1 Then Return Mid(value, 1, idx - 1)
            Return value
        Catch
            Return String.Empty
        End Try
    End Function

#End Region

#Region " View Mail "

    ''' <summary>
    ''' Only one compose window exists, under the key "NewMail". If it is open it is re-activated,
    ''' either through SetActiveWindow or through the detail screen when _defaultView is set;
    ''' otherwise a new frmMailCompose goes to ShowDetailScreen.
    ''' </summary>
    Private Sub AddMail()
        Try
            Dim ff As Object
            Dim mailkey As String = "NewMail"

            If _host.MailCollection.ContainsKey(mailkey) Then
                If _defaultView = False Then
                    SetActiveWindow(mailkey)
                Else
                    ff = _host.MailCollection(mailkey)
                    SetDetailActiveWindow(mailkey)
                End If
            Else
                ff = New frmMailCompose
                ShowDetailScreen(ff, False)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SetMeActive is called late-bound on Object; an entry without that method throws, and the
    ''' error is only logged.
    ''' </summary>
    Private Sub SetActiveWindow(ByVal kkey As String)
        Try
            Dim f As Object = _host.MailCollection(kkey)
            If f IsNot Nothing Then
                f.SetMeActive()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Windows are keyed "M_" plus the row Tag. An open window is activated; in the default view it
    ''' also runs the requested action first. Reply, reply all, forward and print are checked in
    ''' that order, so only the first one set takes effect. A closed mail either reuses a single-tab
    ''' display window or gets a new one.
    ''' </summary>
    Private Sub ViewMail(ByVal rowcell As MailTextAndImageCell, ByVal msent As Boolean, ByVal openinnewtab As Boolean, Optional ByVal reply As Boolean = False, Optional ByVal replyall As Boolean = False, Optional ByVal forward As Boolean = False, Optional ByVal print As Boolean = False)
        Try

            Dim mkey As String = String.Format("M_{0}", rowcell.Tag) 'same unique message id with prefix M_. this will avoid the duplication of key conflict with the message uid

            If _host.MailCollection.ContainsKey(mkey) AndAlso _defaultView = False Then
                SetActiveWindow(mkey)
            Else
                If _host.MailCollection.ContainsKey(mkey) Then 'if the window is already opened, then clicking the message will invoke the reply, replyall,forward,print action
                    Dim fm As frmMailDisplay = TryCast(_host.MailCollection(mkey), frmMailDisplay)
                    If fm IsNot Nothing Then

                        If reply Then
                            fm.mnuReply.PerformClick()
                        ElseIf replyall Then
                            fm.mnuReplyAll.PerformClick()
                        ElseIf forward Then
                            fm.mnuForward.PerformClick()
                        ElseIf print Then
                            fm.mnuPrint.PerformClick()
                        End If

                    End If
                    SetDetailActiveWindow(mkey)
                    Return
                End If

                If Not openinnewtab Then 'open inside same window (single tab)
                    Dim replacemailkey As String = String.Empty
                    ' In single-tab mode the first display window found that is not the compose
                    ' window, not a reply and not a new tab is reused. It must also not be in edit
                    ' mode, unless it already shows this mail.
                    For Each k In _host.MailCollection.Keys
                        If k.ToString.Equals("M") Then
                            Continue For
                        End If
                        Dim frm As frmMailDisplay = TryCast(_host.MailCollection(k), frmMailDisplay)


                        If frm IsNot Nothing AndAlso Not frm.Key = "NewMail" AndAlso Not frm._replymail AndAlso Not frm._newtab Then
                            If Not frm.EditMail OrElse frm.Key.Equals(mkey) Then
                                replacemailkey = frm.Key
                                ' The window's values are changed and EditDetailScreen gets its
                                ' old key; then the detail screen is activated under the new key
                                ' mkey, the mail is loaded, and the action menu is clicked.
                                frm.EditValues(rowcell.Tag, rowcell.tablename, msent)
                                EditDetailScreen(replacemailkey, frm)

                                SetDetailActiveWindow(mkey)
                                frm.DisplayMail(rowcell.Tag, rowcell.tablename, msent)

                                If reply Then
                                    frm.mnuReply.PerformClick()
                                ElseIf replyall Then
                                    frm.mnuReplyAll.PerformClick()
                                ElseIf forward Then
                                    frm.mnuForward.PerformClick()
                                ElseIf print Then
                                    frm.mnuPrint.PerformClick()
                                End If
                                ' Only the first reusable window is taken; if none qualifies, a
                                ' new window is created below.
                                Return
                            End If
                        End If
                    Next

                End If
                Dim fmd As frmMailDisplay = New frmMailDisplay(rowcell.Tag, rowcell.tablename, msent, openinnewtab)

                ' A window that is not yet shown gets the action as a flag before ShowDetailScreen
                ' rather than as a menu click.
                If reply Then
                    fmd.ReplyClick = True
                ElseIf replyall Then
                    fmd.ReplyAllClick = True
                ElseIf forward Then
                    fmd.ForwardClick = True
                ElseIf print Then
                    fmd.PrintClick = True
                End If
                fmd.TopMost = True
                ShowDetailScreen(fmd, False)

            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Negative rows are ignored. The filter grid is used while it is visible, otherwise the sent
    ''' or inbox grid, and lblMailSent chooses the sent flag. Only the inbox branch marks mail read,
    ''' so opening from the filter or sent grid leaves read state unchanged here.
    ''' </summary>
    Public Sub ClickMailToView(ByVal row As Integer, ByVal dgv As DataGridView, ByVal newtab As Boolean, Optional ByVal reply As Boolean = False, Optional ByVal replyall As Boolean = False, Optional ByVal forward As Boolean = False, Optional ByVal print As Boolean = False)
        Try
            If row < 0 Then Return

            opacitydeletemail = True
            lblDeleteMail.Image = BELREDOR.Common.Modcommon.ChangeOpacity(My.Resources.delete2, 1)
            mnuSelectAll.Text = ModCommon.ChangeLanguageForText("Select All")
            If dgvFilterMail.Visible Then
                If lblMailSent.Text = ModCommon.ChangeLanguageForText("Sent") Then
                    ViewMail(CType(dgvFilterMail.Item(0, row), MailTextAndImageCell), True, newtab, reply, replyall, forward, print)
                Else
                    ViewMail(CType(dgvFilterMail.Item(0, row), MailTextAndImageCell), False, newtab, reply, replyall, forward, print)
                End If
            Else
                If lblMailSent.Text = ModCommon.ChangeLanguageForText("Sent") Then
                    ViewMail(CType(dgvMailSent.Item(0, row), MailTextAndImageCell), True, newtab, reply, replyall, forward, print)
                Else
                    ViewMail(CType(dgvMailInbox.Item(0, row), MailTextAndImageCell), False, newtab, reply, replyall, forward, print)
                    ' Removes the Tag from the semicolon list: with "a;b;c;" and Tag b, ";a;b;c;"
                    ' becomes ";a;c;" and Mid drops the lead to give "a;c;". An id is only removed
                    ' when a ';' follows it.
                    If _unreadmail IsNot Nothing Then _unreadmail = Mid(Replace(";" & _unreadmail, ";" & CType(dgvMailInbox.Item(0, row), MailTextAndImageCell).Tag & ";", ";"), 2)
                    DBHelper.OMLOGDB.UpdateReadMail(CType(dgvMailInbox.Item(0, row), MailTextAndImageCell).tablename, CType(dgvMailInbox.Item(0, row), MailTextAndImageCell).Tag)
                    ' Removing the last id, as in "a;" becoming ";" and then "", clears the mail
                    ' alert and the tray icon.
                    If _unreadmail IsNot Nothing AndAlso _unreadmail = "" Then
                        RemoveAlertIcon("Mail")
                        RemoveSystemTrayIcon()
                    End If

                    ' Clearing mbold makes the next repaint draw the row as read.
                    CType(dgvMailInbox.Item(0, row), MailTextAndImageCell).mbold = False
                End If
            End If
            dgv.Focus()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region " Searching "
    ''' <summary>
    ''' Selects the first row in the active grid whose column-0 Tag equals messageID, with
    ''' case-sensitive ordinal matching. A Nothing Tag becomes an empty string through
    ''' concatenation. The selection is cleared first, so no row stays selected when nothing
    ''' matches.
    ''' </summary>
    Private Sub SelectMailRow(ByVal messageID As String)
        Try
            Dim dgv = GetActiveGrid()
            Dim row As DataGridViewRow = dgv.Rows.Cast(Of DataGridViewRow).Where(Function(m) (CType(m.Cells(0), MailTextAndImageCell).Tag & String.Empty).Equals(messageID)).
                                                       FirstOrDefault()
            dgv.ClearSelection()
            If row IsNot Nothing Then
                row.Selected = True
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same Tag match as SelectMailRow; on an exception the error is logged and the
    ''' function falls through to its default return of False.
    ''' </summary>
    Public Function CheckMailExists(ByVal messageID As String) As Boolean
        Try

            Return GetActiveGrid().Rows.Cast(Of DataGridViewRow).Where(Function(m) (CType(m.Cells(0), MailTextAndImageCell).Tag & String.Empty).Equals(messageID)).Count() > 0

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region

End Class
