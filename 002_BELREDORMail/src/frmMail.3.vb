' Fills the mail form's sent, inbox and filter grids, where each row is one text-and-image cell
' whose value joins subject, party, date, files, priority and a decoded preview with _delimiter,
' and whose cell properties carry id, table name, date and read state. LoadMails walks the month
' tables newest first and fetches sent or received logs depending on _mailsent. It passes each
' batch to LoadMailsToGrid, which sends every entry to the filter, sent or inbox adder depending
' on whether the filter grid is visible. Per-view month counters let a later call resume, and
' loading stops once the active grid shows a scrollbar. The second AddMailFilterInGrid instead
' rebuilds the filter grid by copying matching rows from another grid.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO
Imports BELREDOR.User

Partial Public Class frmMail
    Inherits BELREDOR.Plugin.List

#Region "Variables"
#End Region

    ''' <summary>
    ''' Adds one sent-mail row, appended or put at the top, then decorates its cell with the current
    ''' user's image and the message metadata; failures are logged rather than thrown.
    ''' </summary>
    Public Sub AddMailSendGrid(ByVal msgid As String, ByVal mldate As String, ByVal users As String, ByVal subject As String, ByVal files As String, ByVal priority As String, ByVal msg As String, ByVal mailopen As Boolean, Optional ByVal isunread As Boolean = False, Optional ByVal sort As Boolean = False, Optional ByVal inserttop As Boolean = False)
        Dim rcnt = 0
        Try

            Dim ts As New RecipientsTextBuilder
            ' Before the add, RowCount is the index the appended row will get (three rows present
            ' means the new row is index 3); a top insert keeps rcnt at 0.
            If inserttop = False Then
                rcnt = dgvMailSent.RowCount
            End If
            Dim values As String()
            ' The single column is created lazily on the first row; with AllowUserToAddRows off,
            ' RowCount counts only data rows, which the rcnt indexing relies on.
            If dgvMailSent.ColumnCount = 0 Then

                dgvMailSent.AllowUserToAddRows = False

                'Add an image/text column to dgv(the only column)
                Dim col2 As New BELREDOR.Common.TextAndImageColumn(BELREDOR.Common.TextAndImageType.Mail)
                col2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                col2.ReadOnly = True
                col2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvMailSent.Columns.Insert(0, col2)
                dgvMailSent.Sort(dgvMailSent.Columns.Item(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
            ' strto is reset so AddEntry, called once per ';'-separated entry of users, builds the
            ' recipient text from scratch.
            ts.strto = ""
            users.Split(";"c).ToList().ForEach(AddressOf ts.AddEntry)
            ' Drops the last character and collapses doubled separators, e.g. "a;;b;" becomes
            ' "a;b"; if strto is still empty, Mid gets a length of -1 and throws, so the catch
            ' logs it and no row is added.
            ts.strto = Mid(ts.strto, 1, ts.strto.Length - 1).Replace(";;", ";")
            ' If a ';' is still trailing, only that last one is removed.
            If (Strings.Right(ts.strto, 1).Equals(";")) Then
                ts.strto = Mid(ts.strto, 1, ts.strto.Length - 1)
            End If
            ' Field order is fixed: 0 subject, 1 recipients, 2 date, 3 files, 4 priority, 5
            ' decoded message; the filter overload splits on _delimiter and reads indexes 0, 1 and
            ' 5, so the order must not change.
            values = New String() {subject + _delimiter + ts.strto + _delimiter + mldate + _delimiter + files + _delimiter + priority + _delimiter + Common.Func.HttpHtmlDecode(msg)}
            If inserttop Then
                dgvMailSent.Rows.Insert(0, values)
            Else
                dgvMailSent.Rows.Add(values)
            End If

            dgvMailSent.Rows(rcnt).Height = ROW_HEIGHT

            dgvMailSent.Item(0, rcnt).ReadOnly = True
            ' The cast assumes the column's cells are MailTextAndImageCell, which holds because
            ' the column is always built as a TextAndImageColumn of the Mail type.
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Image = currentuserimage
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Tag = msgid
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).priority = priority
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).file = files
            ' ToUsers keeps the raw users string, not the cleaned recipient text shown in the row.
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).ToUsers = users
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).LastMessage = CStr(Common.Func.HttpHtmlDecode(msg))
            ' Table name is "M" plus the four-digit year and two-digit month of mldate; the
            ' invariant culture keeps these digits independent of the user's locale.
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).tablename = "M" + Common.Modcommon.ToDateTime(mldate).ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture)
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).mdate = mldate
            CType(dgvMailSent.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).checked = False

            ' Repaints so the custom cell draws the image and properties set after the row was
            ' added.
            dgvMailSent.Invalidate()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub ChangeLanguage()
        Try
            ' With no languages loaded the captions stay as designed; otherwise each English
            ' caption is passed to ChangeLanguageForText.
            If PLUGIN_HOST.LanguageCount = 0 Then Exit Sub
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
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one inbox row; mdate is the message id (stored as Tag) and mldate the mail date, with
    ''' the same append or top-insert indexing as the sent grid.
    ''' </summary>
    Public Sub AddMailInboxInGrid(
        ByVal mdate As String,
            ByVal mldate As String,
            ByVal sender As String, ByVal userkey As String, ByVal subject As String, ByVal files As String, ByVal priority As String, ByVal msg As String, ByVal unread As Boolean,
         ByVal sort As Boolean, ByVal inserttop As Boolean)
        Dim rcnt = 0
        Try

            If inserttop = False Then
                rcnt = dgvMailInbox.RowCount
            End If
            If dgvMailInbox.ColumnCount = 0 Then

                dgvMailInbox.AllowUserToAddRows = False

                'Add an image/text column to dgv(the only column)
                Dim col2 As New BELREDOR.Common.TextAndImageColumn(BELREDOR.Common.TextAndImageType.Mail)
                col2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                col2.ReadOnly = True
                col2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvMailInbox.Columns.Insert(0, col2)
                dgvMailInbox.Sort(dgvMailInbox.Columns.Item(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
            ' Same six-field layout as the sent grid, with the sender in field 1.
            Dim values As String() = New String() {subject + _delimiter + sender + _delimiter + mldate + _delimiter + files + _delimiter + priority + _delimiter + Common.Func.HttpHtmlDecode(msg)}
            If inserttop Then
                dgvMailInbox.Rows.Insert(0, values)
            Else
                dgvMailInbox.Rows.Add(values)
            End If

            dgvMailInbox.Rows(rcnt).Height = ROW_HEIGHT
            dgvMailInbox.Item(0, rcnt).ReadOnly = True
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).tablename = "M" + Common.Modcommon.ToDateTime(mldate).ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture)
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).LastMessage = CStr(Common.Func.HttpHtmlDecode(msg))
            ' The sender's photo is fetched from the host by user id and cropped to a 21-pixel
            ' circle.
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Image = Common.Modcommon.CropToCircle(_host.GetUsersPhoto(UserID(userkey), sender), 21)
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Tag = mdate
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).priority = priority
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).file = files
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).ToUsers = sender
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).mdate = mldate
            ' Unread state is stored as the string "True" or "False".
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).mbold = CStr(unread)
            CType(dgvMailInbox.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).checked = False
            dgvMailInbox.Item(0, rcnt).ToolTipText = ""

            Dim myFont As New Font("Microsoft Sans Serif", 8, FontStyle.Bold)
            ' Each unread message id is appended with a ';' terminator, so two unread ids give
            ' "a;b;".
            If unread = True Then
                _unreadmail = _unreadmail + mdate + ";"
            End If
            myFont.Dispose()

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Always appends to the filter grid, so rcnt is simply the row count before the add.
    ''' </summary>
    Public Sub AddMailFilterInGrid(ByVal mdate As String, ByVal mldate As String, ByVal users As String, ByVal userkey As String, ByVal subject As String, ByVal files As String, ByVal priority As String, ByVal msg As String, ByVal unread As Boolean, ByVal sort As Boolean)
        Try
            Dim rcnt = dgvFilterMail.RowCount
            If dgvFilterMail.ColumnCount = 0 Then

                dgvFilterMail.AllowUserToAddRows = False

                'Add an image/text column to dgv(the only column)
                Dim col2 As New BELREDOR.Common.TextAndImageColumn(BELREDOR.Common.TextAndImageType.Mail)
                col2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                col2.ReadOnly = True
                col2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvFilterMail.Columns.Insert(0, col2)
                dgvFilterMail.Sort(dgvFilterMail.Columns.Item(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
            Dim values As String() = New String() {subject + _delimiter + users + _delimiter + mldate + _delimiter + files + _delimiter + priority + _delimiter + Common.Func.HttpHtmlDecode(msg)}

            dgvFilterMail.Rows.Add(values)

            dgvFilterMail.Rows(rcnt).Height = ROW_HEIGHT
            dgvFilterMail.Item(0, rcnt).ReadOnly = True
            ' A userkey of "0" comes from LoadMailsToGrid when the sender name matched no user,
            ' and the current user's image is used instead.
            If userkey.Equals("0") Then
                CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Image = currentuserimage
            Else
                CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Image = Common.Modcommon.CropToCircle(_host.GetUsersPhoto(UserID(userkey), ""), 21)
            End If
            CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Tag = mdate
            CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).priority = priority
            CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).file = files
            CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).tablename = "M" + Common.Modcommon.ToDateTime(mldate).ToString("yyyyMM", System.Globalization.CultureInfo.InvariantCulture)
            CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).mdate = mldate
            CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).mbold = CStr(unread)
            dgvFilterMail.Item(0, rcnt).ToolTipText = ""

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the filter grid from the rows of dgv whose subject, party or preview contains str
    ''' case-insensitively, copying the cell value and metadata, then sorts and selects the first
    ''' row.
    ''' </summary>
    Public Sub AddMailFilterInGrid(ByVal str As String, ByVal dgv As DataGridView)
        Dim rcnt As Integer
        Try
            ' Clearing first makes rcnt 0, the index of the first copied row.
            dgvFilterMail.Rows.Clear()
            rcnt = dgvFilterMail.RowCount

            If dgvFilterMail.ColumnCount = 0 Then

                dgvFilterMail.AllowUserToAddRows = False

                'Add an image/text column to dgv(the only column)
                Dim col2 As New BELREDOR.Common.TextAndImageColumn(BELREDOR.Common.TextAndImageType.Mail)
                col2.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                col2.ReadOnly = True
                col2.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                dgvFilterMail.Columns.Insert(0, col2)
                dgvFilterMail.Sort(dgvFilterMail.Columns.Item(0), System.ComponentModel.ListSortDirection.Ascending)
            End If
            Dim arrstr As String()
            For Each row As DataGridViewRow In dgv.Rows
                ' The cell value is split back into its six fields; a value with fewer than six
                ' fields makes index 5 throw, and the catch ends the whole rebuild.
                arrstr = Split(CStr(dgv.Item(0, row.Index).Value), _delimiter)
                ' Both sides are lowered, so "Rep" matches a subject "Weekly report".
                If (arrstr(0).ToLower().Contains(str.ToLower())) OrElse (arrstr(1).ToLower().Contains(str.ToLower())) OrElse (arrstr(5).ToLower().Contains(str.ToLower())) Then

                    dgvFilterMail.Rows.Add(dgv.Item(0, row.Index).Value)
                    dgvFilterMail.Rows(rcnt).Height = ROW_HEIGHT
                    dgvFilterMail.Item(0, rcnt).ReadOnly = True
                    CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Image = CType(dgv.Item(0, row.Index), BELREDOR.Common.MailTextAndImageCell).Image
                    CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).Tag = CType(dgv.Item(0, row.Index), BELREDOR.Common.MailTextAndImageCell).Tag
                    CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).priority = CType(dgv.Item(0, row.Index), BELREDOR.Common.MailTextAndImageCell).priority
                    CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).file = CType(dgv.Item(0, row.Index), BELREDOR.Common.MailTextAndImageCell).file
                    CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).mdate = CType(dgv.Item(0, row.Index), BELREDOR.Common.MailTextAndImageCell).mdate
                    CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).mbold = CType(dgv.Item(0, row.Index), BELREDOR.Common.MailTextAndImageCell).mbold
                    CType(dgvFilterMail.Item(0, rcnt), BELREDOR.Common.MailTextAndImageCell).tablename = CType(dgv.Item(0, row.Index), BELREDOR.Common.MailTextAndImageCell).tablename
                    dgvFilterMail.Item(0, rcnt).ToolTipText = ""
                End If
                ' Updated after every source row, matched or not, so rcnt always equals the next
                ' append index.
                rcnt = dgvFilterMail.RowCount
            Next
            ' Re-sorts the copied rows with CDataGridViewComparer on column 0.
            Dim comparer = New CDataGridViewComparer(0)
            dgvFilterMail.Sort(comparer)
            If dgvFilterMail.RowCount > 0 Then
                dgvFilterMail(0, 0).Selected = True
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Filter-grid visibility is the switch between search mode and the sent or inbox views for
    ''' LoadMails, LoadMailsToGrid and GetActiveGrid.
    ''' </summary>
    Private Function IsFilterVisible() As Boolean
        Return dgvFilterMail.Visible
    End Function

    ''' <summary>
    ''' monthCnt indexes the month tables newest first; months are loaded one by one until the
    ''' active grid shows a scrollbar or the tables run out. mailCount is passed ByVal, so its
    ''' increments stay local.
    ''' </summary>
    Private Sub LoadMails(ByVal monthCnt As Short, ByVal mailCount As Long, Optional ByVal searchValue As String = "")
        Dim id As Long
        Try
            ' A filter load whose search value no longer matches _newSearchValue is dropped before
            ' touching the grid.
            If IsFilterVisible() AndAlso _newSearchValue <> searchValue Then Exit Sub
            ToggleMoreLabel(False)
            'Get the underlying entity weather the result is defined by the search parameter.
            Dim entity As List(Of UserLog)

            Dim tables = DBHelper.OMLOGDB.GetAllMonthTablesDescendingOrder()

            If tables Is Nothing Then Exit Sub

            ' An index past the last table means every month is already loaded.
            If monthCnt > tables.Count - 1 Then Exit Sub

            Do While (monthCnt < tables.Count)

                Dim currentMonthTable = tables.Item(monthCnt).MonthTableName

                ' The search value is tried as a user name; if nothing matches, id keeps its
                ' previous value, which is 0 on the first pass.
                Dim currentuser = UserServices.GetUserByName(searchValue)
                If currentuser IsNot Nothing Then
                    id = currentuser.UserId
                End If
                ' "S" selects sent logs and "R" received logs.
                Dim logType As String = CStr(IIf(_mailsent, "S", "R"))
                entity = DBHelper.OMLOGDB.GetMails(currentMonthTable, logType, searchValue, id)


                Dim hiPriorityIDs As List(Of String) = DBHelper.OMLOGDB.GetHighPriorityMailIDs(currentMonthTable, logType)
                ' The counter is advanced before loading, so the stored value is the next month to
                ' load; e.g. after loading table 1 the view's counter becomes 2, and a later call
                ' with it resumes there.
                monthCnt += 1S

                If IsFilterVisible() Then
                    _filterMonthCount = monthCnt
                ElseIf _mailsent Then
                    _sentMonthCount = monthCnt
                Else
                    _inboxMonthCount = monthCnt
                End If

                If entity IsNot Nothing Then
                    mailCount += entity.Count
                    LoadMailsToGrid(entity, hiPriorityIDs)
                End If
                ' Once the grid scrolls, the remaining months are left for a later call and
                ' CheckRowsAndShowMoreLabel is run.
                If CheckScrollbarShowing(GetActiveGrid) Then
                    CheckRowsAndShowMoreLabel()
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            Common.Func.LogData(ex)
        Finally
            ' Runs on every exit, including the early Exit Sub returns inside the Try, so the
            ' loading label is always hidden.
            ToggleLoadingLabel(False)
        End Try
    End Sub

    ''' <summary>
    ''' Converts each log entry into a grid row: the preview strips tags with a non-greedy regex and
    ''' keeps the first 60 characters, e.g. "&lt;p&gt;Hi &lt;b&gt;there&lt;/b&gt;&lt;/p&gt;" becomes
    ''' "Hi there".
    ''' </summary>
    Private Sub LoadMailsToGrid(ByVal mailLogLst As List(Of UserLog), Optional ByVal highPriorityIDs As List(Of String) = Nothing)
        Try
            Dim sent As String = String.Empty
            Dim recived As String = String.Empty
            Dim msg As String = String.Empty
            Dim from As String = String.Empty
            Dim files As String = String.Empty
            Dim subject As String = String.Empty
            Dim readusers As String = String.Empty
            Dim Priority As String = String.Empty
            If mailLogLst Is Nothing OrElse mailLogLst.Count = 0 Then Exit Sub
            For Each entity As UserLog In mailLogLst

                Dim id As Long
                sent = entity.CreatedTime
                from = entity.FromName
                recived = entity.ToName
                subject = entity.Subject
                msg = entity.Message
                files = entity.FilesAttached
                readusers = entity.readusers
                If files Is Nothing Then files = ""
                ' Edited entries whose message is blank after trimming are skipped.
                If entity.IsEdit AndAlso String.IsNullOrEmpty(entity.Message.Trim) Then Continue For

                Priority = String.Empty
                ' Priority is "H" only for ids the month's high-priority list contains, otherwise
                ' empty.
                If highPriorityIDs IsNot Nothing AndAlso highPriorityIDs.Contains(entity.MessageID) Then
                    Priority = "H"
                End If

                ' Load Filtered Mails
                If IsFilterVisible() Then

                    Dim userkey = "0"
                    Dim users = from

                    Dim user = UserServices.GetUserByName(from)


                    If user IsNot Nothing Then
                        userkey = user.Key
                    End If

                    ' IsUnread is a nullable value; a missing value throws here, and the catch
                    ' stops the rest of the batch.
                    Dim unread = entity.IsUnread.Value
                    ' In sent mode the filter row shows the recipients and the current user's key,
                    ' and is never marked unread.
                    If _mailsent Then
                        users = recived
                        userkey = _currentUser.Key
                        unread = False
                    End If

                    AddMailFilterInGrid(entity.MessageID, sent, users, userkey, subject, files, Priority, Mid(Regex.Replace(msg, "<.*?>", ""), 1, 60), unread, False)
                Else
                    If _mailsent Then
                        AddMailSendGrid(entity.MessageID, sent, recived, subject, files, Priority, Mid(Regex.Replace(msg, "<.*?>", ""), 1, 60), False)
                    Else
                        ' A loop-local Dim without an initializer keeps its value between
                        ' iterations in VB, so it is reset here; an unresolved sender then gets 0
                        ' instead of the previous sender's id.
                        id = 0
                        Dim fromuser = UserServices.GetUserByName(from)
                        If fromuser IsNot Nothing Then
                            id = fromuser.UserId
                        End If

                        AddMailInboxInGrid(entity.MessageID, sent, from, CStr(id), subject, files, Priority, Mid(Regex.Replace(msg, "<.*?>", ""), 1, 60), entity.IsUnread.Value, False, False)
                    End If
                End If

            Next

            ' Refreshes once per batch instead of once per row.
            RefreshGrid()

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub RefreshGrid()
        Try
            GetActiveGrid.Refresh()
            ' DoEvents lets pending paint and input messages run, so rows appear while later
            ' months are still loading; other event handlers can also run at this point.
            Application.DoEvents()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Function GetActiveGrid() As DataGridView
        ' The filter grid takes precedence over the sent/inbox choice whenever it is visible.
        If dgvFilterMail.Visible Then
            Return dgvFilterMail
        End If

        If _mailsent Then
            Return dgvMailSent
        Else
            Return dgvMailInbox
        End If
    End Function

    ''' <summary>
    ''' Reads one mail XML file and adds it to the sent grid, using the file name as the message id.
    ''' </summary>
    Private Sub LoadMailFile(ByVal mfile As FileInfo)
        Dim document As New XmlDataDocument
        Dim nodelist As XmlNodeList
        Dim index As Integer
        Dim date_created As String = ""      'Date created
        Dim usersto As String = ""           'Sent to
        Dim subject As String = ""           'subject
        Dim msg As String = ""               'msg
        Dim attachement As String = ""       'attachement
        Dim priority As String = ""          'Priority
        Dim readusers As String = ""
        Dim str As FileStream = Nothing
        Try
            str = New FileStream(mfile.FullName, FileMode.Open, FileAccess.Read)
            ' With no resolver, external resources referenced by the file are not fetched during
            ' Load.
            document.XmlResolver = Nothing
            document.Load(str)
            ' Only the first MAILSEND element's direct children are read; a file without one makes
            ' Item(0) Nothing, and the resulting error is logged.
            nodelist = document.GetElementsByTagName("MAILSEND")
            For index = 0 To nodelist.Item(0).ChildNodes.Count - 1
                Select Case nodelist.Item(0).ChildNodes.Item(index).Name
                    Case "DATE"
                        date_created = nodelist(0).ChildNodes.Item(index).InnerText.Trim
                    Case "TO"
                        usersto = nodelist(0).ChildNodes.Item(index).InnerText.Trim
                        ' One trailing ';' is removed, so "a;b;" becomes "a;b".
                        If (Strings.Right(usersto, 1).Equals(";")) Then
                            usersto = Mid(usersto, 1, usersto.Length - 1)
                        End If
                    Case "SUBJECT"
                        subject = nodelist(0).ChildNodes.Item(index).InnerText.Trim
                    Case "MESSAGE"
                        msg = nodelist(0).ChildNodes.Item(index).InnerText.Trim
                    Case "FILE"
                        attachement = nodelist(0).ChildNodes.Item(index).InnerText.Trim
                    Case "PRIORITY"
                        priority = nodelist(0).ChildNodes.Item(index).InnerText.Trim
                    Case "READUSERS"
                        readusers = nodelist(0).ChildNodes.Item(index).InnerText.Trim
                End Select
            Next
            ' mailopen is True when readusers contains "|R;" (the first two branches), otherwise
            ' False.
            If readusers.Contains("|R;") AndAlso readusers.Contains("|U;") Then
                AddMailSendGrid(mfile.Name, date_created, usersto, subject, attachement, priority, Mid(Regex.Replace(msg, "<.*?>", ""), 1, 60), True, False)
            ElseIf readusers.Contains("|R;") Then
                AddMailSendGrid(mfile.Name, date_created, usersto, subject, attachement, priority, Mid(Regex.Replace(msg, "<.*?>", ""), 1, 60), True, False)
            Else
                AddMailSendGrid(mfile.Name, date_created, usersto, subject, attachement, priority, Mid(Regex.Replace(msg, "<.*?>", ""), 1, 60), False, False)
            End If

            str.Close()
        Catch ex As Exception
            Common.Func.LogData(ex)
        Finally
            ' Closing again after the Try's own Close is harmless, and this path also closes the
            ' stream when parsing throws.
            If str IsNot Nothing Then str.Close()
        End Try
    End Sub

    Private Sub frmMail_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Handlers are removed before the grids are disposed.
            RemoveHandlers()
            dgvMailInbox.Dispose()
            dgvFilterMail.Dispose()
            EndScrollbarTimer()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnFocusList()
        dgvMailInbox.Focus()
    End Sub

    Private Sub OnsearchKey(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        Try
            If e.KeyCode = Keys.Down Then
                ' Down moves the filter selection one row unless it is already on the last row;
                ' with no current row, the error is logged.
                If dgvFilterMail.CurrentRow.Index + 1 < dgvFilterMail.Rows.Count Then
                    Dim oldsel As Integer = dgvFilterMail.CurrentRow.Index
                    dgvFilterMail.CurrentCell = dgvFilterMail.Rows(oldsel + 1).Cells(0)
                    ' oldsel + 1 is the newly selected row.
                    CType(dgvFilterMail.Item(0, oldsel + 1), BELREDOR.Common.MailTextAndImageCell).Selected = True
                    ' The cell's own Selected flags are switched along with the current cell so
                    ' the custom-drawn highlight follows, and Handled stops further processing of
                    ' the key.
                    CType(dgvFilterMail.Item(0, oldsel), BELREDOR.Common.MailTextAndImageCell).Selected = False
                    dgvFilterMail.Refresh()
                    e.Handled = True
                End If
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub OnSearchOpen()
        Try
            ' Opens the current filter row through ClickMailToView, then hides the host's search
            ' box; nothing happens when no row is current.
            If dgvFilterMail.CurrentRow IsNot Nothing Then
                ClickMailToView(dgvFilterMail.CurrentRow.Index, dgvFilterMail, False, False, False, False, False)
                _host.HideSearchBox()
            End If
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

End Class
