' Handles the task list's interaction with its embedded browser page: it restores the
' last-selected menu from stored settings, reloads on sign-out, and turns key and mouse events
' from the page into script calls and context-menu state. WebTask_MouseDown is the hub: it reads
' the clicked task's tid, source and rsid from DOM attributes, stores them in _tupleTask and packs
' them as "tid||source||rsid" into the Tag of the edit, duplicate and discuss items. The menu
' click handlers later split that Tag back apart, so they depend on a mouse-down having prepared
' it. Errors are caught and passed to LogData rather than propagated.
Imports System.Threading
Imports BELREDOR.Plugin
Imports BELREDOR.Packet
Imports BELREDOR.OMDB
Imports BELREDOR.Common
Imports BELREDOR.Workflow
Imports BELREDOR.User
Imports Newtonsoft.Json

Partial Public Class TaskList
    Inherits BELREDOR.Plugin.List


    ''' <summary>
    ''' Restores the menu selection from two stored settings, and both mode and key must be
    ''' non-empty before anything is sent to the page. When no setting exists at all, the page is
    ''' told to select "M" with the current TaskKey and TaskMode.
    ''' </summary>
    Private Sub SetDetaultTaskType()

        Try
            Dim lstsettings As List(Of OTSettingArgs) = New OTSettings().GetSettingValues(OTDB, "last_selected_menu_key", "last_selected_menu_mode")
            If lstsettings.Count > 0 Then

                ' FirstOrDefault yields Nothing when a setting type is absent, and the
                ' IsNullOrEmpty test below catches that.
                Dim mode As String = lstsettings.Where(Function(s) s.Type = "last_selected_menu_mode").Select(Function(s) s.Value).FirstOrDefault
                Dim key As String = lstsettings.Where(Function(s) s.Type = "last_selected_menu_key").Select(Function(s) s.Value).FirstOrDefault

                If (Not String.IsNullOrEmpty(mode)) AndAlso (Not String.IsNullOrEmpty(key)) Then

                    ' TaskKey and TaskMode take the stored values before the label is built, so
                    ' they keep them even when the "B" branch leaves early.
                    TaskKey = key
                    TaskMode = mode

                    Dim name As String = String.Empty

                    ' For modes C and B the label depends on the project source. An empty source
                    ' gives the chat room name prefixed with #. Otherwise an embedded image tag is
                    ' put before the raw key, so key "abc" becomes "<img src=...>abc".
                    If mode = "C" OrElse mode = "B" Then
                        Dim le As String = New OTProject().GetProjectSource(OTDB, key, "mt", "le")
                        If String.IsNullOrEmpty(le) Then
                            name = String.Format("#{0}", UserServices.GetChatRoomName(key))
                        Else
                            Dim img_tag As String = String.Format("<img src=""{0}"">", HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_16_g, "ot_16_g.png"))
                            name = String.Format("{1}{0}", key, img_tag)
                        End If
                        ' Mode B with OT_USER_ID 0 switches to the all tab instead of selecting
                        ' the stored menu, and skips the script call below.
                        If mode = "B" AndAlso OT_USER_ID = 0 Then
                            SelectAllTab()
                            Return
                        End If

                    ElseIf mode = "U" Then
                        ' For mode U the key is turned into a user id. If no user is found, the
                        ' label stays empty but the selection is still sent.
                        Dim userinfo As BELREDOR.User.UserInfo = BELREDOR.User.UserServices.GetUser(UserID(key))
                        If userinfo IsNot Nothing Then
                            name = String.Format("@{0}", userinfo.Name)
                        End If
                    End If

                    ' The page receives label, key and mode in that order. Modes other than C, B
                    ' and U reach it with an empty label.
                    webTask.Document.InvokeScript("chooseandselectmenuonly", New String() {name, key, mode})
                End If
            Else
                webTask.Document.InvokeScript("chooseandselectmenuonly", New String() {"M", TaskKey, TaskMode})
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' BeginInvoke queues the account refresh and reload onto the thread that owns the control, and
    ''' SetOTAccount runs before ReloadProjectAndTasks.
    ''' </summary>
    Private Sub OnOTSignout()
        Try
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Me.SetOTAccount()
                                                 Me.ReloadProjectAndTasks()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the project list and refreshes the count, then acts on TaskMode. D clears the tasks,
    ''' reloads them from the first page and reselects the menu. C and B fall back to the all tab
    ''' when the project source is Nothing or IsOTTask accepts it. Other modes, and C or B with any
    ''' other source, do nothing more.
    ''' </summary>
    Private Sub ReloadProjectAndTasks()

        Try
            Me.webTask.Document.InvokeScript("clearprojects")
            UpdateTaskCount()
            Select Case TaskMode
                Case "D"
                    Me.webTask.Document.InvokeScript("cleartasks")
                    ' _pageIndex is reset before LoadTask so loading starts from the first page.
                    _pageIndex = 0
                    LoadTask()
                    Me.webTask.Document.InvokeScript("chooseandselectmenuonly", New String() {String.Empty, TaskKey, TaskMode})
                Case "C", "B"
                    Dim projsource As String = New OTProject().GetProjectSource(OTDB, TaskKey, "mt", "le")
                    If projsource Is Nothing OrElse ModCommon.IsOTTask(projsource) Then
                        SelectAndLoadAllTab()
                        Return
                    End If

            End Select

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub OnEnabledPlugin()

        Try

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The OT sign-in, sign-out and separator items are hidden first and shown only when
    ''' I_SYNC_TASK.ShowLogin is set. Exactly one of sign-in or sign-out then appears, chosen by
    ''' whether OT_USER_ID is above 0.
    ''' </summary>
    Public Sub ShowContextMenu()
        Try
            Me.mnuSigninOT.Visible = False
            Me.mnuSignoutOT.Visible = False
            Me.mnuOTSep.Visible = False
            If I_SYNC_TASK.ShowLogin Then
                ' Item captions are reloaded from their Tag values each time the menu is shown.
                Me.mnuSigninOT.Text = CStr(Me.mnuSigninOT.Tag)
                Me.mnuSignoutOT.Text = CStr(Me.mnuSignoutOT.Tag)
                If OT_USER_ID > 0 Then
                    Me.mnuSignoutOT.Visible = True
                    Me.mnuSignoutOT.ToolTipText = OT_NAME
                Else
                    Me.mnuSigninOT.Visible = True
                End If
                Me.mnuOTSep.Visible = True
            End If
            ' The menu opens near the top-right of the browser. With webTask 800 wide and the menu
            ' 200 wide it appears at x = 586, y = 10.
            Me.cmsSettings.Show(webTask, New Point(Me.webTask.Width - Me.cmsSettings.Width - 14, 10))
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Key handler for the page, which ignores every key while the page reports that its OT login
    ''' is showing.
    ''' </summary>
    Private Sub WebTask_keydown(pEvtObj As mshtml.IHTMLEventObj)

        Try
            If Me.webTask.Document.InvokeScript("isotloginshowing") Then Return

            ' Alt+N opens a blank new task (id 0), and Alt+E edits the task last prepared by a
            ' mouse-down. Setting returnValue to False stops the browser's own handling of the
            ' key.
            If pEvtObj.altKey Then
                Select Case pEvtObj.keyCode
                    Case Keys.N
                        OpenTask(0, "", 0)
                        pEvtObj.returnValue = False
                        Return

                    Case Keys.E
                        Me.EditTask()
                        pEvtObj.returnValue = False
                        Return
                End Select
            End If
            Select Case pEvtObj.keyCode
                ' A letter typed outside the search box starts a search with that letter in lower
                ' case, so keyCode 65 (Keys.A) becomes "a". Escape clears the search only while
                ' the search box has focus.
                Case Keys.A To Keys.Z
                    If Me.webTask.Document.InvokeScript("issearchboxfocus") = False Then
                        Me.webTask.Document.InvokeScript("customsearchtask", New String() {CStr(Char.ToLower(ChrW(pEvtObj.keyCode)))})
                        pEvtObj.returnValue = False
                    End If
                Case Keys.Escape
                    If Me.webTask.Document.InvokeScript("issearchboxfocus") Then
                        Me.webTask.Document.InvokeScript("customsearchtask", New String() {String.Empty})
                        pEvtObj.returnValue = False
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Works out which task was clicked and prepares the task context menu. It then shows the menu
    ''' on a right click or opens the editor on Alt+click.
    ''' </summary>
    Private Sub WebTask_MouseDown(pEvtObj As mshtml.IHTMLEventObj)
        Try

            Dim elem As mshtml.IHTMLElement = pEvtObj.srcElement

            ' Text inside a pre element belongs to its parent, so the walk starts one level up.
            If elem.tagName.ToLower = "pre" Then
                elem = elem.parentElement
            End If
            Dim elemparent = elem.parentElement
            Dim pNode As String = CStr(elem.getAttribute("className"))

            If pNode Is Nothing Then pNode = String.Empty


            ' If the element isn't the taskName node, pNode becomes the parent's class, and unless
            ' that parent is the task-list container the walk moves up one level. For example, a
            ' span inside a taskName div makes elem the div and pNode "taskName".
            If Not pNode = "taskName" AndAlso elemparent IsNot Nothing Then
                pNode = CStr(elemparent.getAttribute("className"))
                If Not pNode = "task-list" Then
                    elem = elemparent
                    elemparent = elemparent.parentElement
                End If
            End If

            Dim repeat As Boolean
            If CObj(elem).hasAttribute("repeat") Then
                repeat = Func.CBitToBoolean(CStr(elem.getAttribute("repeat")))
            End If

            Dim tid As Long
            ' On a taskName node the id comes from its tid attribute. Under task-list it comes
            ' from the element id with "task_" removed, so "task_42" gives 42. Any other case, or
            ' an unparsable value, leaves tid at 0.
            If Not pNode = "task-list" Then
                If pNode = "taskName" Then
                    Long.TryParse(CStr(elem.getAttribute("tid")), tid)
                End If
            Else
                Long.TryParse(elem.id.Replace("task_", ""), tid)
            End If



            Dim rsid As Long
            If CObj(elem).hasAttribute("rsid") Then
                Long.TryParse(CStr(elem.getAttribute("rsid")), rsid)
            End If


            ' Every task-specific item and Tag is reset first. A click away from a task therefore
            ' leaves no item visible and the Tags empty, and the edit, duplicate and discuss
            ' handlers return early on an empty Tag.
            Me.mnuDelete.Visible = False
            Me.mnuEditTask.Visible = False
            Me.mnuDiscuss.Visible = False
            Me.mnuDuplicateTask.Visible = False
            Me.mnuDueDate.Visible = False
            Me.mnuTodayDueDate.Visible = False
            Me.mnuTomorrowDueDate.Visible = False

            Me.mnuEditTask.Tag = String.Empty
            Me.mnuDuplicateTask.Tag = String.Empty
            Me.mnuDiscuss.Tag = String.Empty

            _tupleTask = Nothing

            If tid > 0 Then

                Dim source As String = CStr(elem.getAttribute("source"))
                If source Is Nothing Then source = String.Empty
                Me.mnuDelete.Visible = True
                Me.mnuEditTask.Visible = True
                Me.mnuDiscuss.Visible = True
                Me.mnuDuplicateTask.Visible = True

                _tupleTask = Tuple.Create(tid, source, rsid)

                ' All three Tags carry the same "tid||source||rsid" string, for example
                ' "42||mt||7". mnuDelete_Click reads it from mnuEditTask.Tag.
                Me.mnuDuplicateTask.Tag = String.Format("{0}||{1}||{2}", tid, source, rsid)

                Me.mnuEditTask.Tag = String.Format("{0}||{1}||{2}", tid, source, rsid)

                Me.mnuDiscuss.Tag = String.Format("{0}||{1}||{2}", tid, source, rsid)

                Me.webTask.Document.InvokeScript("selecttask", New String() {CStr(tid), CStr(rsid)})

                ' Due-date items are offered only for non-repeating tasks whose source isn't "mt".
                ' Overdue tasks get all three items, minus Today when the parent's edate already
                ' equals today's date. Tasks due today get the general and tomorrow items.
                If Not repeat AndAlso Not source = "mt" Then
                    If StringHelper.IsOverDueTask(elem.outerHTML) Then
                        Me.mnuDueDate.Visible = True
                        Me.mnuTodayDueDate.Visible = True
                        Me.mnuTomorrowDueDate.Visible = True

                        If elemparent IsNot Nothing AndAlso CObj(elemparent).hasAttribute("edate") AndAlso elemparent.getAttribute("edate") = ToDate(Now.Date) Then
                            Me.mnuTodayDueDate.Visible = False
                        End If

                    ElseIf elem.innerHTML.Contains(ModCommon.ChangeLanguageForText("Due: Today")) Then
                        Me.mnuDueDate.Visible = True
                        Me.mnuTomorrowDueDate.Visible = True
                    End If
                End If
            End If

            ' Button 2 is the right button, and its menu opens at the click's client coordinates.
            If pEvtObj.button = 2 Then
                cmsTask.Show(Me.webTask, New Point(pEvtObj.clientX, pEvtObj.clientY))
            ElseIf pEvtObj.altKey Then
                Me.EditTask()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Expands the current selection to the whole word and refocuses the active element. Errors are
    ''' ignored, and since no value is ever set, the function returns False.
    ''' </summary>
    Private Function webTask_MouseDoubleClick(pEvtObj As mshtml.IHTMLEventObj) As Boolean

        Try
            Dim r = DirectCast(DirectCast(Me.webTask.Document.DomDocument, mshtml.IHTMLDocument2).selection.createRange, mshtml.IHTMLTxtRange)
            r.expand("word")
            r.select()
            Me.webTask.Document.ActiveElement.Focus()
        Catch ex As Exception
        End Try

    End Function

    Private Sub webTask_SizeChanged(sender As Object, e As EventArgs) Handles webTask.SizeChanged

        Try
            ' The script call is skipped until the control exists and has a document, so resizes
            ' before that never reach InvokeScript.
            If Not webTask.Created OrElse webTask.Document Is Nothing Then Return
            Me.webTask.Document.InvokeScript("windowonresize")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the string produced by the page's collectselectedtasks, or Nothing if the call
    ''' throws.
    ''' </summary>
    Private Function CollectSelectedTasks() As String

        Try
            Return CStr(Me.webTask.Document.InvokeScript("collectselectedtasks"))
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function


    ''' <summary>
    ''' Deletes the task described by the shared Tag after permission checks and a Yes/No
    ''' confirmation. Nothing happens unless GetProjectTask still finds the task.
    ''' </summary>
    Private Sub mnuDelete_Click(sender As Object, e As EventArgs) Handles mnuDelete.Click

        Try
            Dim param As String() = Split(CStr(Me.mnuEditTask.Tag), "||")
            Dim source As String = String.Empty
            Dim rsid As Long
            ' Missing parts default to an empty source and rsid 0. For example, "42||mt||7" gives
            ' source "mt" and rsid 7.
            If param.Length > 1 Then
                source = param(1)
                If param.Length > 2 Then
                    Long.TryParse(param(2), rsid)
                End If
            End If

            Dim taskname As String = "task"
            Dim ottask As New OTProjectTask
            Dim info As OTProjectTaskArgs = ottask.GetProjectTask(OTDB, CLng(param(0)), source, rsid)

            If info Is Nothing Then Return

            ' Permission checks apply only to source "mt" and empty source. "mt" is renamed to
            ' "meeting" here, which changes both the confirmation text and the source passed to
            ' DeleteTask. A project task is refused when ValidateAdminOnlyChat on its ProjectName
            ' returns True, and any task is refused when HavePermissionToDelete is False.
            If source = "mt" OrElse source = "" Then
                If source = "mt" Then
                    source = "meeting"
                    taskname = "meeting"
                End If

                If info.ProjectID > 0 AndAlso ValidateAdminOnlyChat(info.ProjectName) Then
                    MessageBox.Show(ChangeLanguageForText("Sorry! You don't have permission to delete"), BELREDOR.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK)
                    Return
                ElseIf HavePermissionToDelete(info.CreatedBy) = False Then
                    MessageBox.Show(ChangeLanguageForText("Sorry! You don't have permission to delete"), BELREDOR.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK)
                    Return
                End If

            End If

            If MessageBox.Show(ChangeLanguageForText(String.Format("Are you sure to remove this {0}?", taskname)), BELREDOR.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then

                Dim projectid As Long = info.ProjectID
                ' The id goes to DeleteTask as the raw Tag text, together with the project, group
                ' chat key and remote server of the looked-up task.
                SyncServer.DeleteTask(UserServices.GetCurrentUserID, param(0), source, projectid, info.GroupChatKey, info.RemoteServerID)
            End If

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Opens the discussion for the selected task. "mt" tasks go to the Meeting plugin as a message
    ''' with opengroupchat, taskid, source and, when positive, rsid. All other sources open a group
    ''' chat directly.
    ''' </summary>
    Private Sub mnuDiscuss_Click(sender As Object, e As EventArgs) Handles mnuDiscuss.Click

        Try
            If String.IsNullOrEmpty(CStr(Me.mnuDiscuss.Tag)) Then Return
            Dim param As String() = Split(CStr(Me.mnuDiscuss.Tag), "||")
            Dim source As String = String.Empty
            Dim rsid As Long
            If param.Length > 1 Then
                source = param(1)
                If param.Length > 2 Then
                    Long.TryParse(param(2), rsid)
                End If
            End If
            Dim taskid As Long
            Long.TryParse(param(0), taskid)
            TaskActions.MakeTaskKey(taskid)
            If source = "mt" Then
                Dim msg As New BELREDOR.Packet.protocol.client.Message
                msg.SetAttribute("opengroupchat", 1)
                msg.SetAttribute("taskid", taskid)
                msg.SetAttribute("source", source)
                If rsid > 0 Then
                    msg.SetAttribute("rsid", rsid)
                End If
                ModCommon.PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)
            Else
                Actions.OpenGroupChat(taskid, source, Nothing, rsid)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Grants edit rights to a manager (IsAmManager), or to a user who is the organizer or the
    ''' creator. An exception makes the function return False.
    ''' </summary>
    Public Function HavePermissionToEdit(ByVal organizer As Long, ByVal createdBy As Long) As Boolean

        Try
            Dim isAmAuth As Boolean = ModCommon.PLUGIN_HOST.IsAmManager
            Dim userId As Long = UserServices.GetCurrentUserID
            If isAmAuth = False Then
                If organizer = userId OrElse createdBy = userId Then
                    isAmAuth = True
                End If
            End If
            Return isAmAuth
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Stricter than HavePermissionToEdit: it checks IsAmManagerForAll and accepts only the
    ''' creator, not the organizer. It returns False on an exception.
    ''' </summary>
    Private Function HavePermissionToDelete(ByVal createdBy As Long) As Boolean

        Try
            Dim isAmAuth As Boolean = ModCommon.PLUGIN_HOST.IsAmManagerForAll
            Dim userId As Long = UserServices.GetCurrentUserID
            If isAmAuth = False Then
                If createdBy = userId Then
                    isAmAuth = True
                End If
            End If
            Return isAmAuth
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the room by key and delegates to the overload below, returning False if the lookup
    ''' throws.
    ''' </summary>
    Public Shared Function ValidateAdminOnlyChat(ByVal roomKey As String) As Boolean

        Try
            Dim cRoom As ChatRoomInfo = UserServices.GetChatRoom(roomKey)
            Return ValidateAdminOnlyChat(cRoom)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function

    Public Shared Function ValidateAdminOnlyChat(ByVal cRoom As ChatRoomInfo) As Boolean

        Try
            Dim repository As New OMRepository(OM_DB_PATH)
            ' True only when the room exists, is admin-only, and the current user is neither the
            ' room's owner-admin nor an admin. Callers treat True as a refusal.
            If cRoom IsNot Nothing AndAlso cRoom.AdminOnlyChat AndAlso Not repository.IsChatRoomOwnerAdminUser(cRoom.ChatRoomKey, UserServices.GetCurrentUserID) AndAlso Not UserServices.IsAmAdmin Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try

    End Function


    Private Sub mnuSync_Click(sender As Object, e As EventArgs) Handles mnuSync.Click

        Try
            SyncServer.ThreadSyncTasks(-1)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuNewTask_Click(sender As Object, e As EventArgs) Handles mnuNewTask.Click

        Try
            ' Id 0 with an empty source opens the editor for a new task, the same call Alt+N
            ' makes.
            OpenTask(0, "", 0)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuDuplicateTask_Click(sender As Object, e As EventArgs) Handles mnuDuplicateTask.Click

        Try
            DuplicateTask()
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Parses the shared Tag the same way EditTask does, then hands the task to
    ''' TaskActions.DuplicateMeeting with a new repository and GetEventType(source).
    ''' </summary>
    Private Sub DuplicateTask()

        Try
            If String.IsNullOrEmpty(CStr(Me.mnuDuplicateTask.Tag)) Then Return
            Dim param As String() = Split(CStr(Me.mnuDuplicateTask.Tag), "||")
            Dim source As String = String.Empty
            Dim r_schema As String = String.Empty
            Dim rsid As Long
            If param.Length > 1 Then
                source = param(1)
                If param.Length > 2 Then
                    Long.TryParse(param(2), rsid)
                End If
            End If
            Dim taskid As Long
            Long.TryParse(param(0), taskid)
            Dim repository As New OMRepository(OM_DB_PATH)
            TaskActions.DuplicateMeeting(I_SYNC_TASK, OTDB, repository, source, taskid, GetEventType(source), rsid)
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    Private Sub mnuEditTask_Click(sender As Object, e As EventArgs) Handles mnuEditTask.Click
        Me.EditTask()
    End Sub

    ''' <summary>
    ''' Opens the selected task in the calendar. It needs both a non-empty Tag and a task that
    ''' GetProjectTask still finds. The menu item, Alt+E and Alt+click all reach it.
    ''' </summary>
    Private Sub EditTask()

        Try
            If String.IsNullOrEmpty(CStr(Me.mnuEditTask.Tag)) Then Return
            Dim param As String() = Split(CStr(Me.mnuEditTask.Tag), "||")
            Dim source As String = String.Empty
            Dim rsid As Long
            If param.Length > 1 Then
                source = param(1)
                If param.Length > 2 Then
                    Long.TryParse(param(2), rsid)
                End If
            End If
            Dim taskid As Long
            Long.TryParse(param(0), taskid)
            TaskActions.MakeTaskKey(taskid)
            Dim ottask As New OTProjectTask
            Dim info As OTProjectTaskArgs = ottask.GetProjectTask(OTDB, taskid, source, rsid)
            If info IsNot Nothing Then
                Actions.OpenTaskInCalendar(taskid, source, ToGroupChatKey(info.GroupChatKey), "", 0, "", False, rsid)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub


    ''' <summary>
    ''' The closed and on-hold views exclude each other. Turning one on clears the other's check
    ''' mark and flag, then searchtask is rerun so the list reflects the new filter.
    ''' </summary>
    Private Sub mnuClosedTasks_Click(sender As Object, e As EventArgs) Handles mnuClosedTasks.Click

        Try
            Me.mnuHoldTasks.Checked = False
            _isShowingHoldTasks = False
            Me.mnuClosedTasks.Checked = Not Me.mnuClosedTasks.Checked
            _includeClosedTasks = Me.mnuClosedTasks.Checked
            Me.webTask.Document.InvokeScript("searchtask")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Mirror of mnuClosedTasks_Click for on-hold tasks, clearing the closed-task filter first.
    ''' </summary>
    Private Sub mnuHoldTasks_Click(sender As Object, e As EventArgs) Handles mnuHoldTasks.Click

        Try
            Me.mnuClosedTasks.Checked = False
            _includeClosedTasks = False
            Me.mnuHoldTasks.Checked = Not Me.mnuHoldTasks.Checked
            _isShowingHoldTasks = Me.mnuHoldTasks.Checked
            Me.webTask.Document.InvokeScript("searchtask")

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuTaskRefresh_Click(sender As Object, e As EventArgs) Handles mnuTaskRefresh.Click

        Try
            ' The refresh runs on a thread-pool thread, so the menu click returns without waiting
            ' for it.
            ThreadPool.QueueUserWorkItem(Sub() Actions.OTRefresh())
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    Private Sub mnuSigninOT_Click(sender As Object, e As EventArgs) Handles mnuSigninOT.Click

        Try
            ' Sign-in is handed to the page's otsignin script.
            webTask.Document.InvokeScript("otsignin")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

End Class
