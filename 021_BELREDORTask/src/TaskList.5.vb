' Backs the task list's menus, keyboard shortcuts and embedded web page. Actions go to the page
' through InvokeScript calls on webTask, to the host through PLUGIN_HOST, and into storage through
' OTSettings and I_SYNC_TASK. The due-date menu items rebuild the task held in _tupleTask and save
' it again through AddTask. The submit-for-approval form and the task board are each kept as a
' single instance: a new one is created only when none is open, otherwise the open one is reused.
' Almost every member catches its own exceptions and passes them to Func.LogData, so a failure is
' logged rather than thrown back into the event loop.
Imports System.Runtime.InteropServices
Imports BELREDOR.Plugin
Imports OM.Packet
Imports BELREDOR.Common
Imports BELREDOR.User

Partial Public Class TaskList
    Inherits BELREDOR.Plugin.List

   'Required by the Windows Form Designer

#Region "Menu events"

   Private Sub mnuSignoutOT_Click(sender As Object, e As EventArgs) Handles mnuSignoutOT.Click
      Try
         ' Runs the page's "otsignout" script. Any script or document error is logged and then
         ' ignored.
         webTask.Document.InvokeScript("otsignout")
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub mnuHelp_Click(sender As Object, e As EventArgs) Handles mnuHelp.Click
      Try
         Process.Start("https://support.example/tasks-to-do-lists/")
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub mnuTodayDueDate_Click(sender As Object, e As EventArgs) Handles mnuTodayDueDate.Click
      Try
         ' Now.Date has its time set to midnight. SetDueDateTodayTomorrow keeps only the year,
         ' month and day of the date it receives.
         SetDueDateTodayTomorrow(Now.Date)
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub mnuTomorrowDueDate_Click(sender As Object, e As EventArgs) Handles mnuTomorrowDueDate.Click
      Try
         ' Adds one day to today's midnight, so only the calendar date moves forward.
         SetDueDateTodayTomorrow(DateAdd(DateInterval.Day, 1, Now.Date))
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

#End Region

   Private Sub TaskList_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
      Try
         ' Alt+N opens an empty new task and Alt+E edits the current one. Each of these returns
         ' early, so neither reaches the letter-search branch below.
         If e.Alt Then
            Select Case e.KeyCode
               Case Keys.N
                  OpenTask(0, "", 0)
                  e.SuppressKeyPress = True
                  Exit Sub
               Case Keys.E
                  EditTask()
                  e.SuppressKeyPress = True
                  Exit Sub
            End Select
         End If

         ' Ctrl without Alt sends the key to a host command. Ctrl+Alt combinations, and Alt with
         ' any letter other than N or E, skip this block and go to the Else branch.
         If e.Control And Not e.Alt Then
            Select Case e.KeyCode
               Case Keys.U
                  PLUGIN_HOST.ShowUserList()
                  e.SuppressKeyPress = True
               Case Keys.I
                  PLUGIN_HOST.ShowPluginInformation()
                  e.SuppressKeyPress = True
               Case Keys.S
                  PLUGIN_HOST.ShowSettings()
                  e.SuppressKeyPress = True
               Case Keys.M
                  PLUGIN_HOST.ChangeMailListTab()
                  e.SuppressKeyPress = True
               Case Keys.P
                  PLUGIN_HOST.ChangeReportListTab()
               Case Keys.D
                  PLUGIN_HOST.ChangeDeskListTab()
               Case Keys.E
                  PLUGIN_HOST.ChangeDriveListTab()
                  e.SuppressKeyPress = True
               Case Keys.W
                  PLUGIN_HOST.ChangeWallListTab()
                  e.SuppressKeyPress = True
               Case Keys.R
                  PLUGIN_HOST.ChangeReminderListTab()
                  e.SuppressKeyPress = True
               Case Keys.N
                  PLUGIN_HOST.ChangeNotesListTab()
                  e.SuppressKeyPress = True

               ' These keys are listed on purpose with no action, so Ctrl with any of them does
               ' nothing here.
               Case Keys.T
               Case Keys.Q
               Case Keys.V
               Case Keys.K
               Case Keys.J
               Case Keys.L
               Case Keys.O
            End Select

         Else
            ' A letter key's code is its uppercase character code. For example, pressing k gives
            ' Keys.K (75), and ChrW(75) opens the search box with "K".
            Select Case e.KeyCode
               Case Keys.A To Keys.Z
                  _host.ShowSearchBox(ChrW(e.KeyCode))
            End Select
         End If
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

#Region "Javascript functions"

   Private Sub SetOTAccount()
      Try
         ' Sends the current account's id and name to the page's "setotaccount" script.
         webTask.Document.InvokeScript("setotaccount", New String() {OT_USER_ID, OT_NAME})
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub SetOTLoginName()
      Try
         Dim sValue As String = New OTSettings().GetSettingValue(OTDB, "ot_login_name")

         ' The page's login name is set only when a value is stored. An empty setting leaves the
         ' page unchanged.
         If Not String.IsNullOrEmpty(sValue) Then
            webTask.Document.InvokeScript("setloginname", New String() {sValue})
         End If
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub SelectActiveRow()
      Try
         Dim windowKey As String = PLUGIN_HOST.GetActiveWindowKey()

         ' Only a window key that contains "Task" can point to a row. Any other active window
         ' leaves the selection unchanged.
         If Not (windowKey.Contains("Task")) Then
            Exit Sub
         End If

         Dim taskID As Long
         ' The value TrimTaskKey returns goes to SelectRow as its first argument, and the value it
         ' puts in taskID goes as the second. A return value of 0 means no row can be selected.
         Dim id As Long = TaskActions.TrimTaskKey(windowKey, taskID)

         If id = 0 Then Exit Sub

         SelectRow(id, taskID, "")
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub SelectRow(taskID As Long, remoteServerID As Long, arg1 As String)
      Try
         ' The two Long values are converted to strings to fill the script's argument array. arg1
         ' is not used.
         webTask.Document.InvokeScript("selecttask", New String() {taskID, remoteServerID})
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub UnselectRow(taskID As Long, remoteServerID As Long, arg1 As String)
      Try
         ' Mirrors SelectRow, calling the "deselecttask" script with the same argument layout.
         webTask.Document.InvokeScript("deselecttask", New String() {taskID, remoteServerID})
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub OnUpdateSyncStatus(status As String)
      Try
         Me.BeginInvoke(New MethodInvoker(Sub()

                                          End Sub))
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Function GetEventType(source As String) As Int16
      Try
         ' The source string is mapped to a fixed code: "mt" gives 7, "ot" gives 9, and any other
         ' value, including an empty string, gives 8.
         Select Case source
            Case "mt"
               Return 7
            Case "ot"
               Return 9
            Case Else
               Return 8
         End Select
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Function

#End Region

   Private Sub SetDueDateTodayTomorrow(newDueDate As DateTime)
      Try
         Dim objTask As New OTProjectTask
         Dim objTaskUsers As New OTProjectTaskUsers

         ' Loads the task named by the three parts of _tupleTask. If no task is found, nothing is
         ' saved.
         Dim task As OTProjectTaskArgs = objTask.GetProjectTask(OTDB, _tupleTask.Item1, _tupleTask.Item2, _tupleTask.Item3)

         If task Is Nothing Then Return

         task.TempFollowers = String.Empty

         Dim iList As List(Of OTProjectTaskUserArgs) = objTaskUsers.GetProjectTaskUsers(OTDB, New Long() {_tupleTask.Item1}, _tupleTask.Item2, _tupleTask.Item3)

         If iList IsNot Nothing AndAlso iList.Count > 0 Then
            ' Builds the follower list as "id||type" entries joined by commas. The Key is used
            ' when UserID is not positive. For example, users (5, type 1) and (0, key "abc", type
            ' 2) give "5||1,abc||2".
            task.TempFollowers = String.Join(",", iList.Select(Function(tu) IIf(tu.UserID > 0, tu.UserID, tu.Key) & "||" & tu.Type).ToArray)
         End If

         ' Keeps the old finish time's hour and minute and sets the seconds to zero. For example,
         ' an old finish time of 17:45:30 moved to tomorrow becomes tomorrow at 17:45:00.
         Dim d As New Date(newDueDate.Year, newDueDate.Month, newDueDate.Day, task.FinishDate.Hour, task.FinishDate.Minute, 0)
         task.FinishDate = d

         ' Saves the whole task again with the new finish date. The start, finish and reminder
         ' dates are converted with UTCFormatDate, and the closed flag is turned into a Short with
         ' Func.CBit.
         I_SYNC_TASK.AddTask(OTDB, UserServices.GetCurrentUserID, task.ServerTaskID, task.Source, task.TaskName,
                             TaskActions.UTCFormatDate(task.StartDate), TaskActions.UTCFormatDate(task.FinishDate), task.TaskStatusID,
                             task.AssigneeID, task.TempFollowers, task.ProjectID, task.ProjectName, CShort(task.PercentageComplete),
                              CShort(task.TaskPriority), task.Description, CShort(Func.CBit(task.IsClosed)), String.Empty, task.AssigneeName, task.GroupChatKey,
                              task.AttachmentFiles, task.Repeat, task.Duration,
                             TaskActions.UTCFormatDate(task.ReminderDate), task.DuplicateGroupChatKey, task.RemoteServerID, task.CreatedBy, task.NotifyMessage, String.Empty)

      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

#Region "Recent user"

   Public Sub OnAddRecentUser(key As String, isGroupchat As Boolean)
      Try
         ' Passes 1 to ToggleRecentChat here, and OnRemoveRecentUser passes 0. isGroupchat is not
         ' used.
         ToggleRecentChat(key, 1)
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Public Sub OnRemoveRecentUser(key As String, isGroupchat As Boolean)
      Try
         ToggleRecentChat(key, 0)
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub ToggleRecentChat(key As String, val As Int16)
      Try
         Me.BeginInvoke(New MethodInvoker(Sub()

                                          End Sub))
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

#End Region

   Private Sub OnSetChatroomValue(projectmode As String, key As String)
      Try
         ' Only items that are ToolStripMenuItem are compared by Name. The loop stops at the first
         ' one whose name matches key.
         For Each item As Object In cmsSettings.Items
            Dim i As ToolStripMenuItem = TryCast(item, ToolStripMenuItem)
            If i IsNot Nothing AndAlso i.Name = key Then Exit Sub
         Next
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Public Sub OpenTaskBoard()
      Try
         ' A new board is created when none exists or the previous one has been disposed. The
         ' SetChatroomValue handler is attached only at creation, so reopening an existing board
         ' does not add it a second time.
         If TASK_BOARD_FORM Is Nothing OrElse TASK_BOARD_FORM.IsDisposed Then
            TASK_BOARD_FORM = New TaskBoard
            AddHandler TASK_BOARD_FORM.SetChatroomValue, AddressOf OnSetChatroomValue
            TASK_BOARD_FORM.Show()
         Else
            ' An existing board is brought forward instead of being created again.
            TASK_BOARD_FORM.ShowTaskBoardWindow()
         End If
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub mnuTaskBoard_Click(sender As Object, e As EventArgs)
      OpenTaskBoard()
   End Sub

   Private Sub webTask_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webTask.PreviewKeyDown
      Try
         ' Repeats the Ctrl shortcuts for when the web browser control has focus. Setting
         ' IsInputKey marks the key as an input key for the browser control rather than a dialog
         ' key.
         If e.Control And Not e.Alt Then
            Select Case e.KeyCode
               Case Keys.U
                  PLUGIN_HOST.ShowUserList()
                  e.IsInputKey = True
               Case Keys.I
                  PLUGIN_HOST.ShowPluginInformation()
                  e.IsInputKey = True
               Case Keys.S
                  PLUGIN_HOST.ShowSettings()
                  e.IsInputKey = True
               Case Keys.M
                  PLUGIN_HOST.ChangeMailListTab()
               Case Keys.P
                  PLUGIN_HOST.ChangeReportListTab()
                  e.IsInputKey = True
               Case Keys.D
                  PLUGIN_HOST.ChangeDeskListTab()
                  e.IsInputKey = True
               Case Keys.E
                  PLUGIN_HOST.ChangeDriveListTab()
                  e.IsInputKey = True
               Case Keys.W
                  PLUGIN_HOST.ChangeWallListTab()
                  e.IsInputKey = True
               Case Keys.R
                  PLUGIN_HOST.ChangeReminderListTab()
                  e.IsInputKey = True
               Case Keys.N
                  PLUGIN_HOST.ChangeNotesListTab()
                  e.IsInputKey = True

               Case Keys.T
               Case Keys.Q
               Case Keys.V
               Case Keys.K
               Case Keys.J
               Case Keys.L
               Case Keys.O
            End Select
         End If
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub SetTaskNotification()
      Try
         Dim tSettingArgs As List(Of OTSettingArgs) = New OTSettings().GetSettingValues(OTDB, New String() {"task_notification", "show_future_task"})
         ' Each setting's value is the first match of its type, or Nothing if that type is
         ' missing.
         Dim s As String = (From st In tSettingArgs Where st.Type = "task_notification" Select st.Value).FirstOrDefault
         Dim sf As String = (From st In tSettingArgs Where st.Type = "show_future_task" Select st.Value).FirstOrDefault

         ' A missing or empty value defaults to enabled. Assigning True to the String gives
         ' "True", which CStrToBoolean then reads.
         If String.IsNullOrEmpty(s) Then
            s = True
         End If

         If String.IsNullOrEmpty(sf) Then
            sf = True
         End If

         mnuTaskNotification.Checked = Func.CStrToBoolean(s)
         mnuFutureTasks.Checked = Func.CStrToBoolean(sf)
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub SaveTaskNotification()
      Try
         ' Stores the menu item's current checked state, so this must run after the click handler
         ' has toggled it.
         Call New OTSettings().AddSetting(OTDB, "task_notification", mnuTaskNotification.Checked)
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub SaveFutureAask()
      Try
         Call New OTSettings().AddSetting(OTDB, "show_future_task", mnuFutureTasks.Checked)
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub mnuTaskNotification_Click(sender As Object, e As EventArgs) Handles mnuTaskNotification.Click
      Try
         ' The menu item's check mark is toggled here by hand, and the saved setting follows the
         ' new state.
         mnuTaskNotification.Checked = Not mnuTaskNotification.Checked

         SaveTaskNotification()
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub mnuFutureTasks_Click(sender As Object, e As EventArgs) Handles mnuFutureTasks.Click
      Try
         mnuFutureTasks.Checked = Not mnuFutureTasks.Checked

         SaveFutureAask()
         ' Showing or hiding future tasks changes which rows are listed, so the projects and tasks
         ' are reloaded after the setting is saved.
         ReloadProjectAndTasks()
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Public Sub AddTaskSubmitApproval(tID As Long, src As String, rsID As Long)
      Try
         'check if there is already an open submit for approval form
         'if there is then edit that form else open a new one
         If _taskSubmitApproval IsNot Nothing Then
            ' Reuses the open form: it loads the new task values and brings that form to the front
            ' instead of opening a second one.
            _taskSubmitApproval.EditValues(tID, src, rsID)
            _taskSubmitApproval.Activate()
            Exit Sub
         End If

         _taskSubmitApproval = New TaskSubmitForApproval(tID, src, rsID)
         ' Manual placement is needed so that the Location set below is used instead of the form's
         ' default position.
         _taskSubmitApproval.StartPosition = FormStartPosition.Manual

         'watch if the form is closed
         AddHandler _taskSubmitApproval.FormClosed, AddressOf AddAddTaskSubmitApproval_FormClosed
         'get the center location of the main window
         Dim mainWindowLocation As Point = PLUGIN_HOST.GetMainWindowLocation()
         Dim mainWindowSize As Size = PLUGIN_HOST.GetMainWindowSize()

         ' Centres the form over the host's main window. For example, a window at (100,50) sized
         ' 1000x800 with a 400x300 form gives (100+500-200, 50+400-150) = (400,300). The halves
         ' are computed as Double and converted to Integer for the Point.
         Dim modal As New Point(mainWindowLocation.X + mainWindowSize.Width / 2 - _taskSubmitApproval.Width / 2, _
                                mainWindowLocation.Y + mainWindowSize.Height / 2 - _taskSubmitApproval.Height / 2)
         _taskSubmitApproval.Location = modal

         'show the form
         _taskSubmitApproval.Show(Me)
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   Private Sub AddAddTaskSubmitApproval_FormClosed(sender As Object, e As FormClosedEventArgs)
      Try
         If _taskSubmitApproval IsNot Nothing Then
            ' Detaches the handler and clears the field so the next AddTaskSubmitApproval call
            ' creates a new form.
            RemoveHandler _taskSubmitApproval.FormClosed, AddressOf AddAddTaskSubmitApproval_FormClosed

            _taskSubmitApproval.Dispose()
            _taskSubmitApproval = Nothing
         End If
      Catch ex As Exception
         Func.LogData(ex)
      End Try
   End Sub

   'Form overrides dispose to clean up the component list.
   <System.Diagnostics.DebuggerNonUserCode()>
   Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
         ' Disposes the designer's component container only during an explicit dispose. The base
         ' form is always disposed, in the Finally block.
         If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
         End If
      Finally
         MyBase.Dispose(disposing)
      End Try
   End Sub

End Class
