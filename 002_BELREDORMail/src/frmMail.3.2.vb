' Fills three one-column mail grids (sent, inbox and search results) with summary rows, each one
' cell of type MailTextAndImageCell. The cell value is a single string of subject, address, date,
' files, priority and message preview joined by _delimiter, and the cell's properties carry the
' same data plus the message id (Tag), month table name, date and unread flag. LoadMails walks the
' month tables newest first, fetches each month's mails and passes them to LoadMailsToGrid. That
' method sends every record to the add method for the view on screen: filter grid first if
' visible, else sent or inbox by _mailsent. The month counters it updates hold the next table
' index for that view, and the text-filter overload rebuilds the search grid by copying matching
' rows out of another grid.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports BELREDOR.Common
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.Packet
Imports BELREDOR.Packet.Mail
Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports System.Linq

Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

    ''' <summary>
    ''' Adds one row to the sent grid, appended at the bottom or inserted at the top when inserttop
    ''' is True, and fills the cell properties that the drawing and opening code reads.
    ''' </summary>
    Public Sub AddMailSendGrid(ByVal msgid As String, ByVal mldate As String, _
                               ByVal users As String, ByVal subject As String,
                               ByVal files As String, ByVal priority As String, _
                               ByVal msg As String, ByVal mailopen As Boolean, _
                               Optional ByVal isunread As Boolean = False, _
                               Optional ByVal sort As Boolean = False, _
                               Optional ByVal inserttop As Boolean = False)
        ' Index of the row about to be added: RowCount before Add is the appended row's index
        ' (three existing rows means the new row is index 3), while an inserted row is always
        ' index 0.
        Dim _rcnt As Integer = 0
        Try
            Dim rr As New strs
            If Not inserttop Then
                _rcnt = dgvMailSent.RowCount
            End If
            ' The single column is created lazily on the first row. AllowUserToAddRows is turned
            ' off so RowCount counts only real rows and _rcnt really points at the new row rather
            ' than being shifted by the placeholder row.
            If dgvMailSent.ColumnCount = 0 Then
                dgvMailSent.AllowUserToAddRows = False
                Dim dgvTextBoxColumn3 As New TextAndImageColumn(
                TextAndImageType.Show)
                dgvTextBoxColumn3.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                dgvTextBoxColumn3.ReadOnly = True
                dgvTextBoxColumn3.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvMailSent.Columns.Insert(0, dgvTextBoxColumn3)
                dgvMailSent.Sort(dgvMailSent.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
            ' Each ';'-separated piece of users is handed to rr.ad, which builds rr.s, and the
            ' result is then tidied for display.
            rr.s = ""
            users.Split(";").ToList.ForEach(AddressOf rr.ad)
            ' Drops the last character and collapses doubled separators; if rr.s is still empty,
            ' Mid gets a length of -1 and throws, so the Catch logs it and no row is added.
            ' Example: "a;;b;" becomes "a;;b", then "a;b".
            rr.s = Mid(rr.s, 1, rr.s.Length - 1).Replace(";;", ";")
            ' A separator left at the end after collapsing is stripped too, so the displayed
            ' recipient list never ends in ';'.
            If Strings.Right(rr.s, 1).Equals(";") Then
                rr.s = Mid(rr.s, 1, rr.s.Length - 1)
            End If
            ' The cell value packs six fields in a fixed order (subject, recipients, date, files,
            ' priority, preview); the filter overload below relies on positions 0, 1 and 5.
            Dim row() As String = {subject + _delimiter + rr.s + _delimiter + mldate + _
                                   _delimiter + files + _delimiter + priority + _delimiter + Func.HttpHtmlDecode(msg)}
            If inserttop Then
                dgvMailSent.Rows.Insert(0, row)
            Else
                dgvMailSent.Rows.Add(row)
            End If
            dgvMailSent.Rows(_rcnt).Height = 70
            dgvMailSent.Item(0, _rcnt).ReadOnly = True
            ' Sent mails always show the current user's picture, and Tag holds the message id used
            ' to find the mail again.
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).Image = currentuserimage
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).Tag = msgid
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).priority = priority
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).file = files
            ' ToUsers keeps the raw users string as passed in, not the tidied rr.s that is
            ' displayed.
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).ToUsers = users
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).LastMessage = Func.HttpHtmlDecode(msg)
            ' Month table name is "M" plus the year and two-digit month of mldate, so a date in
            ' the third month gives a name ending in 03.
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).tablename = "M" & _
                BELREDOR.Common.Modcommon.ToDateTime(mldate).ToString("yyyyMM", CultureInfo.InvariantCulture)
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).mdate = mldate
            DirectCast(dgvMailSent.Item(0, _rcnt), MailTextAndImageCell).checked = False
            dgvMailSent.Invalidate()
        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Relabels the form's labels and menu items through ChangeLanguageForText; nothing changes
    ''' when the host has no languages loaded.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount() = 0 Then
                Return
            End If
            lblMail1.Text = ChangeLanguageForText("Mail")
            lblMailSent.Text = ChangeLanguageForText("Inbox")
            mnuOpeninnewtab.Text = ChangeLanguageForText("Open In new Tab")
            mnuNewMail.Text = ChangeLanguageForText("New Mail")
            mnuViewMail.Text = ChangeLanguageForText("View Mail")
            mnuDeleteMail.Text = ChangeLanguageForText("Delete Mail")
            mnuPrintMail.Text = ChangeLanguageForText("Print Mail")
            mnuReplymail.Text = ChangeLanguageForText("Reply Mail")
            mnuReplyAllMail.Text = ChangeLanguageForText("Reply All Mail")
            mnuForwardMail.Text = ChangeLanguageForText("Forward Mail")
            mnuSelectAll.Text = ChangeLanguageForText("Select All")
            mnuInbox.Text = ChangeLanguageForText("Inbox")
            mnuSent.Text = ChangeLanguageForText("Sent")
        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Inbox counterpart of AddMailSendGrid, with the same row index and lazy column rules, but it
    ''' shows the sender and the sender's photo and records the unread state.
    ''' </summary>
    Public Sub AddMailInboxInGrid(ByVal mdate As String, ByVal mldate As String, ByVal sender As String, _
                                  ByVal userkey As String, ByVal subject As String, _
                                  ByVal files As String, ByVal priority As String, ByVal msg As String,
                                  ByVal unread As Boolean, ByVal sort As Boolean, ByVal inserttop As Boolean)
        Dim _rcnt As Integer = 0
        Try
            If Not inserttop Then
                _rcnt = dgvMailInbox.RowCount
            End If
            If dgvMailInbox.ColumnCount = 0 Then
                dgvMailInbox.AllowUserToAddRows = False
                Dim dgvTextBoxColumn As New TextAndImageColumn(
                TextAndImageType.Show)
                dgvTextBoxColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                dgvTextBoxColumn.ReadOnly = True
                dgvTextBoxColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvMailInbox.Columns.Insert(0, dgvTextBoxColumn)
                dgvMailInbox.Sort(dgvMailInbox.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
            Dim row() As String = {subject + _delimiter + sender + _delimiter + mldate + _
                                   _delimiter + files + _delimiter + priority + _delimiter + Func.HttpHtmlDecode(msg)}
            If inserttop Then
                dgvMailInbox.Rows.Insert(0, row)
            Else
                dgvMailInbox.Rows.Add(row)
            End If
            dgvMailInbox.Rows(_rcnt).Height = 70
            dgvMailInbox.Item(0, _rcnt).ReadOnly = True
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).tablename = "M" & _
                BELREDOR.Common.Modcommon.ToDateTime(mldate).ToString("yyyyMM", CultureInfo.InvariantCulture)
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).LastMessage = Func.HttpHtmlDecode(msg)
            ' The sender's photo is looked up by the user id taken from userkey and the sender
            ' name, then cropped to a circle of size 21.
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).Image = BELREDOR.Common.Modcommon.CropToCircle(_host.GetUsersPhoto(ModCommon.UserID(userkey), sender), 21)
            ' Here Tag is set from mdate, which LoadMailsToGrid fills with the message id, while
            ' the cell's mdate property gets the log date from mldate.
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).Tag = mdate
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).priority = priority
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).file = files
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).ToUsers = sender
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).mdate = mldate
            ' mbold carries the unread flag for the cell.
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).mbold = unread
            DirectCast(dgvMailInbox.Item(0, _rcnt), MailTextAndImageCell).checked = False
            dgvMailInbox.Item(0, _rcnt).ToolTipText = ""
            Dim boldFont As New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Bold)
            boldFont.Dispose()
            ' Unread ids are appended each with a trailing ';', so two unread mails x and y give
            ' "x;y;"; an id added twice appears twice.
            If unread = True Then
                _unreadmail = _unreadmail & mdate & ";"
            End If
        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one search result row to the filter grid; unlike the sent and inbox methods it
    ''' cannot insert at the top.
    ''' </summary>
    Public Sub AddMailFilterInGrid(ByVal mdate As String, ByVal mldate As String, ByVal users As String, _
                                   ByVal userkey As String, ByVal subject As String, _
                                   ByVal files As String, ByVal priority As String, ByVal msg As String,
                                   ByVal unread As Boolean, ByVal sort As Boolean)
        Try
            Dim _rcnt As Integer = dgvFilterMail.RowCount
            If dgvFilterMail.ColumnCount = 0 Then
                dgvFilterMail.AllowUserToAddRows = False
                Dim dgvTextBoxColumn5 As New TextAndImageColumn(
                TextAndImageType.Show)
                dgvTextBoxColumn5.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                dgvTextBoxColumn5.ReadOnly = True
                dgvTextBoxColumn5.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvFilterMail.Columns.Insert(0, dgvTextBoxColumn5)
                dgvFilterMail.Sort(dgvFilterMail.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
            Dim row() As String = {subject + _delimiter + users + _delimiter + mldate + _
                                   _delimiter + files + _delimiter + priority + _delimiter + Func.HttpHtmlDecode(msg)}
            dgvFilterMail.Rows.Add(row)
            dgvFilterMail.Rows(_rcnt).Height = 70
            dgvFilterMail.Item(0, _rcnt).ReadOnly = True
            ' LoadMailsToGrid passes "0" when the sender name did not resolve to a user outside
            ' the sent view; that case shows the current user's image, and any other key is looked
            ' up as a photo with an empty name.
            If userkey.Equals("0") Then
                DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).Image = currentuserimage
            Else
                DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).Image = BELREDOR.Common.Modcommon.CropToCircle(_host.GetUsersPhoto(ModCommon.UserID(userkey), ""), 21)
            End If
            DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).Tag = mdate
            DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).priority = priority
            DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).file = files
            DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).tablename = "M" & _
                BELREDOR.Common.Modcommon.ToDateTime(mldate).ToString("yyyyMM", CultureInfo.InvariantCulture)
            DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).mdate = mldate
            DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).mbold = unread
            dgvFilterMail.Item(0, _rcnt).ToolTipText = ""
        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the filter grid from scratch out of the rows of dgv, keeping rows whose subject,
    ''' address or preview contains str, ignoring case.
    ''' </summary>
    Public Sub AddMailFilterInGrid(ByVal str As String, ByVal dgv As DataGridView)
        Try
            dgvFilterMail.Rows.Clear()
            Dim _rcnt As Integer = dgvFilterMail.RowCount
            If dgvFilterMail.ColumnCount = 0 Then
                dgvFilterMail.AllowUserToAddRows = False
                Dim dgvTextBoxColumn5 As New TextAndImageColumn(
                TextAndImageType.Show)
                dgvTextBoxColumn5.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                dgvTextBoxColumn5.ReadOnly = True
                dgvTextBoxColumn5.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvFilterMail.Columns.Insert(0, dgvTextBoxColumn5)
                dgvFilterMail.Sort(dgvFilterMail.Columns(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
            For Each row As DataGridViewRow In dgv.Rows
                ' Splits the packed cell value back into its fields; a value with fewer than six
                ' parts throws here, and the Catch ends the filtering with the rows copied so far.
                Dim s() As String = Split(CStr(dgv.Item(0, row.Index).Value), _delimiter)
                If s(0).ToLower.Contains(str.ToLower) OrElse s(1).ToLower.Contains(str.ToLower) OrElse _
                    s(5).ToLower.Contains(str.ToLower) Then
                    ' The whole packed string is copied as the new cell value, and the cell
                    ' properties are copied one by one from the source cell below.
                    dgvFilterMail.Rows.Add(dgv.Item(0, row.Index).Value)
                    dgvFilterMail.Rows(_rcnt).Height = 70
                    dgvFilterMail.Item(0, _rcnt).ReadOnly = True
                    DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).Image = DirectCast(dgv.Item(0, row.Index), MailTextAndImageCell).Image
                    DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).Tag = DirectCast(dgv.Item(0, row.Index), MailTextAndImageCell).Tag
                    DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).priority = DirectCast(dgv.Item(0, row.Index), MailTextAndImageCell).priority
                    DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).file = DirectCast(dgv.Item(0, row.Index), MailTextAndImageCell).file
                    DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).mdate = DirectCast(dgv.Item(0, row.Index), MailTextAndImageCell).mdate
                    DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).mbold = DirectCast(dgv.Item(0, row.Index), MailTextAndImageCell).mbold
                    DirectCast(dgvFilterMail.Item(0, _rcnt), MailTextAndImageCell).tablename = DirectCast(dgv.Item(0, row.Index), MailTextAndImageCell).tablename
                    dgvFilterMail.Item(0, _rcnt).ToolTipText = ""
                End If
                ' Recomputed after every source row so it always names the index the next matching
                ' row will get.
                _rcnt = dgvFilterMail.RowCount
            Next
            ' Once all matches are in, the grid is sorted with CDataGridViewComparer on column 0.
            dgvFilterMail.Sort(New CDataGridViewComparer(0))
            ' When at least one row matched, the first one is selected so the search keys have a
            ' starting point.
            If dgvFilterMail.RowCount > 0 Then
                dgvFilterMail.Item(0, 0).Selected = True
            End If
        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

    Private Function IsFilterVisible() As Boolean
        Return dgvFilterMail.Visible
    End Function

    ''' <summary>
    ''' Loads mails month by month starting at table index monthCnt, adding to the running total
    ''' mailCount, until more than five mails are loaded or the tables run out.
    ''' </summary>
    Private Sub LoadMails(ByVal monthCnt As Short, ByVal mailCount As Long, Optional ByVal searchValue As String = "")
        Try

            ' A search that is no longer the latest one (_newSearchValue) is dropped, so older
            ' results do not end up in the filter grid.
            If IsFilterVisible() AndAlso Me._newSearchValue <> searchValue Then
                Return
            End If

            ToggleMoreLabel(False)

            Dim lstMailsent As List(Of UserLog)

            ' Tables come newest first, so monthCnt 0 is the most recent month.
            Dim mailTables As List(Of TableLog) = DBHelper.OMLOGDB.GetAllMonthTablesDescendingOrder()

            If mailTables Is Nothing Then Exit Sub

            While (monthCnt <= (mailTables.Count - 1))
                Dim tableName As String = mailTables.Item(monthCnt).MonthTableName
                Dim searchId As Long
                ' If the search text matches a user name, that user's id is also passed to
                ' GetMails next to the text.
                Dim searchUser As UserInfo = UserServices.GetUserByName(searchValue)
                If (Not searchUser Is Nothing) Then
                    searchId = searchUser.UserId
                End If
                ' "S" asks for sent mails and "R" for received ones, chosen by _mailsent.
                lstMailsent = DBHelper.OMLOGDB.GetMails(tableName, IIf(_mailsent, "S", "R"), searchValue, searchId)

                ' The counter is advanced before it is stored, so each view's saved count is the
                ' index of the next month table still to load.
                monthCnt += 1S

                If IsFilterVisible() Then
                    _filterMonthCount = monthCnt
                ElseIf _mailsent Then
                    _sentMonthCount = monthCnt
                Else
                    _inboxMonthCount = monthCnt
                End If

                If lstMailsent IsNot Nothing Then
                    mailCount += lstMailsent.Count
                    Me.LoadMailsToGrid(lstMailsent)
                End If

                ' Example: with three tables, month 0 giving 2 mails and month 1 giving 4, the
                ' total reaches 6 after month 1 and loading stops with the counter at 2. If the
                ' grid then shows no scrollbar, CheckRowsAndShowMoreLabel is called.
                If mailCount > 5 Then
                    If CheckScrollbarShowing(GetActiveGrid()) Then
                        Exit Sub
                    End If
                    CheckRowsAndShowMoreLabel()
                    Exit Sub
                End If
            End While
        Catch exc As Exception
            Func.LogData(exc)
        Finally
            ' Runs on every exit, including the early Return and Exit Sub paths, so the loading
            ' label is always hidden.
            ToggleLoadingLabel(False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns one month's log records into grid rows for whichever view is showing, then refreshes
    ''' that grid once for the whole batch.
    ''' </summary>
    Private Sub LoadMailsToGrid(ByVal mailLogLst As List(Of UserLog))
        Try
            Dim logDateTime As String = String.Empty
            Dim _toName As String = String.Empty
            Dim _subject As String = String.Empty
            Dim _message As String = String.Empty
            Dim _files As String = String.Empty
            Dim _priority As String = String.Empty
            Dim _todiffType As String = String.Empty
            Dim _fromname As String = String.Empty

            If mailLogLst Is Nothing OrElse mailLogLst.Count = 0 Then
                Exit Sub
            End If

            For Each lg As UserLog In mailLogLst

                logDateTime = lg.CreatedTime
                _fromname = lg.FromName
                _toName = lg.ToName
                _subject = lg.Subject
                _message = lg.Message
                _files = lg.FilesAttached
                _todiffType = lg.readusers

                ' Missing attachments become an empty string so the packed row and the cell's file
                ' property always get a string.
                If _files Is Nothing Then
                    _files = ""
                End If

                ' Edited records whose message is blank are skipped and get no row.
                If lg.IsEdit AndAlso String.IsNullOrEmpty(lg.Message.Trim()) Then
                    Continue For
                End If

                ' The filter grid wins over the sent and inbox grids, matching GetActiveGrid.
                If IsFilterVisible() Then

                    Dim _senderid As String = "0"
                    Dim _sendername As String = _fromname
                    Dim _sender As UserInfo = UserServices.GetUserByName(_fromname)
                    If (Not _sender Is Nothing) Then
                        _senderid = _sender.Key
                    End If

                    Dim _isunread As Boolean = lg.IsUnread
                    ' In the sent view a filter row shows the recipients with the current user's
                    ' key for the picture and is never marked unread.
                    If _mailsent Then
                        _sendername = _toName
                        _senderid = Me._currentUser.Key
                        _isunread = False
                    End If

                    ' The preview removes tags with a non-greedy pattern and keeps at most 60
                    ' characters, so "<b>Hi</b> there" becomes "Hi there".
                    AddMailFilterInGrid(lg.MessageID, logDateTime, _sendername, _senderid, _
                                        _subject, _files, _priority, Mid(Regex.Replace(_message, "<.*?>", ""), 1, 60), _isunread, False)
                ElseIf Me._mailsent Then
                    AddMailSendGrid(lg.MessageID, logDateTime, _toName, _subject, _
                                    _files, _priority, Mid(Regex.Replace(_message, "<.*?>", ""), 1, 60), False)
                Else
                    Dim userId As Long = 0L
                    Dim _sender As UserInfo = UserServices.GetUserByName(_fromname)
                    If (Not _sender Is Nothing) Then
                        userId = _sender.UserId
                    End If
                    ' The numeric user id (0 when the sender name is unknown) is passed as the
                    ' userkey string that AddMailInboxInGrid turns back into a user id.
                    AddMailInboxInGrid(lg.MessageID, logDateTime, _fromname, userId, _
                                       _subject, _files, _priority, Mid(Regex.Replace(_message, "<.*?>", ""), 1, 60), lg.IsUnread, False, False)
                End If

            Next
            RefreshGrid()
        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Repaints the active grid and lets pending window messages run, so rows show up while loading
    ''' goes on.
    ''' </summary>
    Private Sub RefreshGrid()
        Try
            GetActiveGrid().Refresh()
            Application.DoEvents()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The filter grid takes priority whenever it is visible; otherwise _mailsent picks the sent or
    ''' inbox grid.
    ''' </summary>
    Private Function GetActiveGrid() As DataGridView
        If dgvFilterMail.Visible Then
            Return Me.dgvFilterMail
        Else
            If Me._mailsent Then
                Return Me.dgvMailSent
            Else
                Return Me.dgvMailInbox
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads a saved mail from an XML file and adds it to the sent grid, using the file name as the
    ''' message id.
    ''' </summary>
    Private Sub LoadMailFile(ByVal mfile As IO.FileInfo)
        Dim xmlDoc As New Xml.XmlDataDocument
        Dim xmlNode As Xml.XmlNodeList
        Dim i As Integer
        Dim mdate As String = "", mto As String = "", msubject As String = "", _
            mmessage As String = "", mfile1 As String = "", mpriority As String = "", _
            unread As String = ""
        Dim fs As IO.FileStream = Nothing
        Try
            fs = New IO.FileStream(mfile.FullName, IO.FileMode.Open, IO.FileAccess.Read)
            ' With no resolver set, the loaded document does not resolve any external resources.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(fs)
            xmlNode = xmlDoc.GetElementsByTagName("MAILSEND")
            ' Only the first MAILSEND element is read; if there is none, xmlNode(0) is Nothing, so
            ' the loop throws and the Catch logs it. When a tag repeats, the last one wins.
            For i = 0 To xmlNode(0).ChildNodes.Count - 1
                With xmlNode(0)
                    Select Case .ChildNodes.Item(i).Name
                        Case "DATE"
                            mdate = .ChildNodes.Item(i).InnerText.Trim
                        Case "TO"
                            mto = .ChildNodes.Item(i).InnerText.Trim
                            ' A trailing ';' on the recipient list is removed before display.
                            If Strings.Right(mto, 1).Equals(";") Then
                                mto = Mid(mto, 1, mto.Length - 1)
                            End If
                        Case "SUBJECT"
                            msubject = .ChildNodes.Item(i).InnerText.Trim
                        Case "MESSAGE"
                            mmessage = .ChildNodes.Item(i).InnerText.Trim
                        Case "FILE"
                            mfile1 = .ChildNodes.Item(i).InnerText.Trim
                        Case "PRIORITY"
                            mpriority = .ChildNodes.Item(i).InnerText.Trim
                        Case "READUSERS"
                            unread = .ChildNodes.Item(i).InnerText.Trim
                    End Select
                End With
            Next
            ' Any READUSERS text containing "|R;" passes True as the mailopen argument, whether or
            ' not "|U;" is also present; otherwise False is passed.
            If unread.Contains("|R;") AndAlso unread.Contains("|U;") Then
                AddMailSendGrid(mfile.Name, mdate, mto, msubject, mfile1, mpriority, _
                                Mid(Regex.Replace(mmessage, "<.*?>", ""), 1, 60), True)
            ElseIf unread.Contains("|R;") Then
                AddMailSendGrid(mfile.Name, mdate, mto, msubject, mfile1, mpriority, _
                                Mid(Regex.Replace(mmessage, "<.*?>", ""), 1, 60), True)
            Else
                AddMailSendGrid(mfile.Name, mdate, mto, msubject, mfile1, mpriority, _
                                Mid(Regex.Replace(mmessage, "<.*?>", ""), 1, 60), False)
            End If
            fs.Close()
        Catch ex As Exception
            Func.LogData(ex)
        Finally
            ' Closes the stream on every path, including a failed parse.
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Event handlers are removed before the grids are disposed, and the scrollbar timer is ended
    ''' last.
    ''' </summary>
    Private Sub frmMail_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try

            RemoveHandlers()

            Me.dgvMailInbox.Dispose()
            Me.dgvFilterMail.Dispose()

            EndScrollbarTimer()

        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Moves keyboard focus to the inbox grid.
    ''' </summary>
    Private Sub OnFocusList()
        Me.dgvMailInbox.Focus()
    End Sub

    ''' <summary>
    ''' Down arrow moves the filter grid's selection, and its cell-level Selected flag, down one row
    ''' and marks the key handled. On the last row the index+1 lookup throws first, so the Catch
    ''' logs it and the selection stays put.
    ''' </summary>
    Private Sub OnsearchKey(ByVal sender As Object, ByVal e As KeyEventArgs)
        Try
            If e.KeyCode = Keys.Down Then
                If dgvFilterMail.CurrentRow.Index + 1 < 0 AndAlso dgvFilterMail.Rows.Count < 2 Then
                    Exit Sub
                End If
                Dim oldselctedrow As Integer = dgvFilterMail.CurrentRow.Index
                dgvFilterMail.Rows(dgvFilterMail.CurrentRow.Index + 1).Selected = True
                DirectCast(dgvFilterMail.Item(0, dgvFilterMail.CurrentRow.Index + 1), MailTextAndImageCell).Selected = True
                DirectCast(dgvFilterMail.Item(0, oldselctedrow), MailTextAndImageCell).Selected = False
                dgvFilterMail.Refresh()
                e.Handled = True
            End If
        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the filter grid's current row through ClickMailToView and then hides the host's search
    ''' box; with no current row it does nothing.
    ''' </summary>
    Private Sub OnSearchOpen()

        Try
            If dgvFilterMail.CurrentRow Is Nothing Then Exit Sub
            ClickMailToView(dgvFilterMail.CurrentRow.Index, dgvFilterMail, False, False, False, False, False)
            _host.HideSearchBox()
        Catch exc As Exception
            Func.LogData(exc)
        End Try
    End Sub

End Class
