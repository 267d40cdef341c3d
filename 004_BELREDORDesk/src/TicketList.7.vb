' Adds ticket-history paging, hover images and tooltips, an embedded search popup and Ctrl-key tab
' shortcuts to the TicketList form, plus a row comparer that orders tickets by update date.
' Clicking the history label sends a history request, and ParseTicketHistory later fills dgvTicket
' page by page and shows the "more" label while rows remain. The file also defines a shared
' per-key message queue. Add enqueues responses under one lock, DoTask drains a key's queue in
' FIFO order and routes each item outside the lock, and DoAllTask drains every key that has
' pending items.
Imports BELREDOR
Imports BELREDOR.DeskModule
Imports BELREDOR.Common
Imports BELREDOR.Controls
Imports BELREDOR.User.DeskClient
Imports BELREDOR.User.Windows
Imports BELREDOR.User.Common.SockModule

Partial Public Class TicketList
    Inherits System.Windows.Forms.Form

#Region "  BackandForth - Ticket History "

    Private Sub lblTicketHistory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTicketHistory.Click
        Try
            ' The same label toggles both ways. While history is shown it closes history;
            ' otherwise it disables the header controls and shows the loading label before the
            ' request goes out.
            If _isShowingTicketHistory Then
                CloseTicketHistory()
            Else
                ToggleHeaderControls(False)
                ToggleLoadingLabel(True)
                DeskActions.RequestTicketHistory()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub lblTicketHistoryBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTicketHistoryBack.Click
        Try
            CloseTicketHistory()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub ParseTicketHistory(ByVal response As Object)
        Try
            ' The flag is set before any data is checked, so a reply with no data still leaves the
            ' form in history mode and the next click on the label closes it.
            _isShowingTicketHistory = True
            Dim value = GetVals(response, "data")
            ' A count that is not a valid number throws here and is logged, so no rows are
            ' added.
            Dim totalTicketCount = CInt(GetVal(response, "count"))
            ' With no data it hides the loading label and returns here, leaving the grid
            ' unchanged.
            If value Is Nothing Then
                ToggleLoadingLabel(False)
                Return
            End If
            ToggleLoadingLabel(False)
            ToggleMoreLabel(False)
            ' Page 1 starts a fresh list. Later pages append to the rows already in the grid,
            ' which is what the count check below relies on.
            If DCLIENT.TicketHistoryPageCount = 1 Then
                dgvTicket.Rows.Clear()
            End If
            For Each info As Object In value
                Dim ticket = DeskActions.ParseTicketList(info)
                AddTicketToGrid(ticket, False)
            Next
            ' The grid's row count is compared with the server's total. For example, a count of 45
            ' with 20 rows loaded after page 1 gives 20 < 45, so "more" is shown; once 45 rows are
            ' present it stays hidden.
            If dgvTicket.Rows.Count < totalTicketCount Then
                ToggleMoreLabel(True)
            End If
            SelectTicket()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "  MOUSE HOVER AND LEAVE "

    Private Sub lblSearchMail_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSearchMail.MouseHover
        lblSearchMail.Image = My.Resources.search2_blue
        ' The two translated words are joined with no separator between them.
        Dim toolStr As String = ChangeLanguageForText("Search") & ChangeLanguageForText("Desk")
        TicketToolTip.SetToolTip(lblSearchMail, toolStr)
    End Sub

    Private Sub lblSearchMail_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSearchMail.MouseLeave
        lblSearchMail.Image = My.Resources.search2
    End Sub

    Private Sub lblTicketHistoryBack_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTicketHistoryBack.MouseHover
        lblTicketHistoryBack.Image = My.Resources.arrow_back3_blue
        Dim toolStr As String = ChangeLanguageForText("Ticket History Back")
        TicketToolTip.SetToolTip(lblTicketHistoryBack, toolStr)
    End Sub

    Private Sub lblTicketHistoryBack_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTicketHistoryBack.MouseLeave
        lblTicketHistoryBack.Image = My.Resources.arrow_back3
    End Sub

    Private Sub lblTicketHistory_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTicketHistory.MouseHover
        lblTicketHistory.Image = My.Resources.ticket_history_blue
        Dim toolStr As String = ChangeLanguageForText("Ticket History")
        TicketToolTip.SetToolTip(lblTicketHistory, toolStr)
    End Sub

    Private Sub lblTicketHistory_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTicketHistory.MouseLeave
        ' Leaving restores the image through SetTicketHistoryImage rather than a fixed resource,
        ' unlike the other labels, which reset to one constant image.
        SetTicketHistoryImage()
    End Sub

    Private Sub SetTicketHistoryImage()
        lblTicketHistory.Image = Func.GetResourceImage(My.Resources.ticket_history_light, My.Resources.ticket_history)
    End Sub

    Private Sub lblSettings_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSettings.MouseHover
        lblSettings.Image = My.Resources.dot_v_b
    End Sub

    Private Sub lblSettings_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSettings.MouseLeave
        lblSettings.Image = My.Resources.dot_vertical
    End Sub

    Private Sub lblMoreTabs_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMoreTabs.MouseHover
        lblMoreTabs.Image = My.Resources.dot_blue
    End Sub

    Private Sub lblMoreTabs_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMoreTabs.MouseLeave
        lblMoreTabs.Image = My.Resources.dot
    End Sub

#End Region

#Region "  SEARCH  WINDOW "
    Private Sub OpenSearchWindow()
        Try
            ' An open popup is reused. Its page script clears the menu selection and the search
            ' re-runs with the current text, so no second form is created.
            If _tSearch IsNot Nothing Then
                _tSearch.webSearch.Document.InvokeScript("unselectmenu")
                _tSearch.searchvalue(txtSearch.TBox.Text)
            Else
                _tSearch = New TicketSearch(Me)
                ' A Form must have TopLevel set to False before it can be placed inside another
                ' control, here the panel.
                _tSearch.TopLevel = False
                _tSearch.Dock = System.Windows.Forms.DockStyle.Fill
                ' The panel is placed 7 pixels right of the search box and overlaps its bottom
                ' edge by 8 pixels, so it appears as a dropdown under the search box.
                pnlTicketSearchBox.Location = New Point(pnlSearchTicket.Location.X + 7, pnlSearchTicket.Location.Y + pnlSearchTicket.Height - 8)
                Me.Controls.Add(pnlTicketSearchBox)
                AddHandler _tSearch.FormClosed, AddressOf OnTicketSearchClosed
                _tSearch.Show()
                ' The search runs after Show and before GetHeight, so the panel is sized from the
                ' popup's state after this search; its width is fixed at 198 and 2 pixels are
                ' added to the height.
                _tSearch.searchvalue(txtSearch.TBox.Text)
                pnlTicketSearchBox.Size = New Size(198, _tSearch.GetHeight() + 2)
                pnlTicketSearchBox.Controls.Add(_tSearch)
                pnlTicketSearchBox.BringToFront()
                pnlTicketSearchBox.Visible = True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnTicketSearchClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
        Try
            ' The handler is detached and the reference cleared, so the next OpenSearchWindow
            ' builds a new popup instead of calling into the closed one.
            RemoveHandler _tSearch.FormClosed, AddressOf OnTicketSearchClosed
            pnlTicketSearchBox.Controls.Remove(_tSearch)
            _tSearch = Nothing
            pnlTicketSearchBox.Visible = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "  SHORTCUT KEYS FOR TAB SWITCHING  "

    Private Sub TicketList_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        Try
            ' Only Ctrl without Alt is matched. Shift is not tested, so Ctrl+Shift with the same
            ' letter also triggers.
            If e.Control AndAlso Not e.Alt Then
                Select Case e.KeyCode
                    Case Keys.U
                        '--Display Users List-------------------------
                        PLUGIN_HOST.ShowUserList()
                        ' Marking the key as an input key stops it from being preprocessed as a
                        ' dialog key before the form's key handling sees it.
                        e.IsInputKey = True
                    Case Keys.I
                        '--Display Plugin Information-----------------
                        PLUGIN_HOST.ShowPluginInformation()
                        e.IsInputKey = True
                    Case Keys.S
                        '--Display Settings---------------------------
                        PLUGIN_HOST.ShowSettings()
                        e.IsInputKey = True
                    Case Keys.P
                        '--Switch Tab to Report ----------------------
                        PLUGIN_HOST.ChangeReportListTab()
                        e.IsInputKey = True
                    Case Keys.M
                        '--Switch Tab to Mail -----------------------
                        PLUGIN_HOST.ChangeMailListTab()
                        e.IsInputKey = True
                    Case Keys.R
                        '--Switch Tab to Reminder --------------------
                        PLUGIN_HOST.ChangeReminderListTab()
                        e.IsInputKey = True
                    Case Keys.D
                        '--Switch Tab to Desk -----------------------
                        PLUGIN_HOST.ChangeDeskListTab()
                        e.IsInputKey = True
                    Case Keys.E
                        '--Switch Tab to Drive -----------------------
                        PLUGIN_HOST.ChangeDriveListTab()
                        e.IsInputKey = True
                    Case Keys.W
                        '--Switch Tab to Wall -----------------------
                        PLUGIN_HOST.ChangeWallListTab()
                        e.IsInputKey = True
                    Case Keys.T
                        '--Switch Tab to Tasks ----------------------
                        PLUGIN_HOST.ChangeTaskListTab()
                        e.IsInputKey = True
                    Case Keys.N
                        '--Switch Tab to Notes ----------------------
                        PLUGIN_HOST.ChangeNotesListTab()
                        e.IsInputKey = True
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "  CDataGridViewComparer "
    ''' <summary>
    ''' Orders DataGridView rows by the TicketUpdatedDate of their first cell, newest first. The
    ''' constructor arguments are stored but are not read by Compare.
    ''' </summary>
    Public Class CDataGridViewComparer
        Implements IComparer
        Private m_Col As Integer
        Private filter As Boolean = False
        Public Sub New()

        End Sub

        Public Sub New(column As Integer, filtter As Boolean)
            m_Col = column
            filter = filtter
        End Sub

        Public Function Compare(x As Object, y As Object) As Integer Implements System.Collections.IComparer.Compare

            ' The casts of the two rows sit outside the Try, so a non-row argument throws to the
            ' sort caller instead of being logged.
            Dim row1 As DataGridViewRow = DirectCast(x, DataGridViewRow)
            Dim row2 As DataGridViewRow = DirectCast(y, DataGridViewRow)

            Dim key1 = CStr(row1.Cells(0).Tag)
            Dim key2 = CStr(row2.Cells(0).Tag)

            Try
                Dim cell As DeskTextAndImageCell = DirectCast(row1.Cells(0), DeskTextAndImageCell)

                Dim updatedDate1 = DirectCast(row1.Cells(0), DeskTextAndImageCell).TicketUpdatedDate
                Dim updatedDate2 = DirectCast(row2.Cells(0), DeskTextAndImageCell).TicketUpdatedDate
                ' The DateTime result is inverted to give descending order. For example, row1 at
                ' 10:00 and row2 at 11:00 gives a negative compare, so 1 is returned and row1
                ' sorts after row2.
                Dim result = DateTime.Compare(updatedDate1, updatedDate2)
                If result < 0 Then
                    Return 1
                ElseIf result = 0 Then
                    Return 0
                Else
                    Return -1
                End If
            Catch ex As Exception
                ' After a logged failure the function ends without a Return, so VB yields 0 and
                ' the pair is treated as equal.
                LogData(ex)
            End Try


        End Function
    End Class


#End Region

End Class

#Region "  TicketTaskQueueManager  "
''' <summary>
''' Holds one FIFO queue of pending responses per key, shared across the process. Every change to
''' the list goes through _lock.
''' </summary>
Friend NotInheritable Class ToDoQueueTask
    Private Shared _taskList As New List(Of TaskQueueInfo)
    Private Shared ReadOnly _lock As New Object()

    Public Shared Sub Add(ByVal key As String, ByVal [response] As Object)
        Try
            Dim tInfo As TaskQueueInfo = Nothing
            Dim isNew As Boolean
            SyncLock _lock
                ' CheckTaskExists and GetTask run while _lock is already held. GetTask takes it
                ' again, which works because SyncLock is re-entrant on the same thread.
                If CheckTaskExists(key) Then tInfo = GetTask(key)
                If tInfo Is Nothing Then
                    tInfo = New TaskQueueInfo()
                    tInfo.Key = key
                    isNew = True
                End If
                tInfo.ElementQueue.Enqueue([response])
                ' A new entry joins the list only after its first item is queued, so no listed
                ' task starts with an empty queue.
                If isNew Then _taskList.Add(tInfo)
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public Shared Sub Remove(ByVal key As String)
        Try
            If _taskList Is Nothing Then Return
            SyncLock _lock
                ' An unknown key makes GetTask return Nothing, and removing Nothing from the list
                ' finds no match and changes nothing.
                _taskList.Remove(GetTask(key))
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function CheckTaskExists(ByVal key As String) As Boolean
        ' This takes no lock itself; within this class it is called only from code that already
        ' holds _lock.
        Return _taskList.Where(Function(t) t.Key = key).Count > 0
    End Function

    Public Shared Function GetTask(ByVal key As String) As TaskQueueInfo
        Dim tInfo As TaskQueueInfo = Nothing
        Try
            SyncLock _lock
                If CheckTaskExists(key) Then tInfo = _taskList.Where(Function(t) t.Key = key).FirstOrDefault
            End SyncLock
        Catch ex As Exception
        End Try
        Return tInfo
    End Function


    ''' <summary>
    ''' Returns a snapshot array, so callers can loop over it while DoTask removes entries from the
    ''' live list.
    ''' </summary>
    Public Shared Function GetTasks() As TaskQueueInfo()
        SyncLock _lock
            Return _taskList.ToArray()
        End SyncLock
    End Function
    Public Shared Function GetTasksCount() As Integer
        Return _taskList.Count
    End Function

    Public Shared Sub DoTask(ByVal key As String)
        Try
            Dim tInfo As TaskQueueInfo = GetTask(key)
            If tInfo IsNot Nothing Then
                tInfo.IsProcess = True
                ' The check for an empty queue and the dequeue happen under one lock. An Add that
                ' arrives while an item is being processed lands in this same entry, so the loop
                ' drains it too. Once the queue is empty the entry is removed, and a later Add for
                ' the key starts a new entry.
                Do
                    Dim [response] As Object
                    SyncLock _lock
                        If tInfo.ElementQueue.Count = 0 Then
                            Remove(key)
                            Exit Do
                        End If
                        [response] = tInfo.ElementQueue.Dequeue()
                    End SyncLock
                    ' Each item is processed outside the lock, so handlers do not hold _lock while
                    ' they run.
                    DoTask(tInfo, [response])
                Loop
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub DoTask(ByVal tInfo As TaskQueueInfo, ByVal [response] As Object)
        Try
            ' Responses queued under the PRE_AUTH key go to DCLIENT; every other key goes to
            ' TicketRouter.
            If tInfo.Key = ToDoTaskKeywords.PRE_AUTH Then
                DCLIENT.OnMessageReceived(response)
            Else
                TicketRouter.OnMessageReceived(response)
            End If
        Catch ex As Exception
            ' A failure is logged per message, so the draining loop in DoTask moves on to the next
            ' item.
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub DoAllTask()
        Try
            If _taskList.Count = 0 Then Return
            For Each item As TaskQueueInfo In GetTasks()
                ' Only keys with queued items are drained. Each DoTask call empties that key's
                ' queue and removes its entry.
                If item.ElementQueue.Count > 0 Then DoTask(item.Key)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub Dispose()
        Try
            If _taskList IsNot Nothing Then
                ' Clearing the list drops every key together with any responses still waiting in
                ' its queue.
                _taskList.Clear()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class

Friend NotInheritable Class TaskQueueInfo
    Public Key As String
    Public ElementQueue As New Queue(Of Object)
    Public IsProcess As Boolean
End Class

Friend NotInheritable Class ToDoTaskKeywords
    Public Const PRE_AUTH As String = "PRE_AUTH"
End Class

#End Region
