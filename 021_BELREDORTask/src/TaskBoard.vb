' Shows the user's tasks on an HTML board hosted in a WebBrowser and keeps it in step with the
' local task database by calling named script functions in the page. Loading writes the markup,
' injects styles and script, restores window settings and the saved chat room, then fills the page
' through AppendTask. AppendTask places each task with GetTaskDueStatus and tracks per-column
' counts and last-task IDs that are used for paging. Three views share that path: due-date
' columns, status columns and a paged list. Background callbacks reach the UI thread through
' BeginInvoke, and menu actions act on the task recorded by ShowContextMenu.
Imports System.Globalization
Imports System.Text
Imports mshtml
Imports BELREDOR.OMDB
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.OMDB.DTO

Public Class TaskBoard
    Inherits frmBorder

    ''' <summary>
    ''' Script helper built around this form. BrowserControlDocumentWrite installs it as the page's
    ''' ObjectForScripting, so window.external calls from the page go to it.
    ''' </summary>
    Private ReadOnly _taskboardScript As New TaskBoardScriptHelper(Me)
    ''' <summary>
    ''' "M" when the window was last saved maximized and "N" otherwise. It stays empty until
    ''' Loadsettings reads it, so the first SaveWindowSizeLocation always writes the state.
    ''' </summary>
    Private _windowState As String = String.Empty
    ''' <summary>
    ''' Set only by mnuExit_Click and OnUserSignOff. When True, TaskBoard_FormClosing lets the form
    ''' close instead of hiding it to the tray.
    ''' </summary>
    Private _exit As Boolean
    ''' <summary>
    ''' Tray-icon setting. Together with _exit it decides whether a user close only hides the form.
    ''' </summary>
    Private _isLoadEnabled As Boolean = False
    ''' <summary>
    ''' Last persisted window top. The four bounds fields are Short, so CShort on a coordinate
    ''' outside -32768..32767 throws and the save ends in the catch block.
    ''' </summary>
    Private _top As Short

    Private _left As Short

    Private _width As Short

    Private _height As Short
    ''' <summary>
    ''' Right-click position inside the browser, captured in WebTaskBoard_mousedown and used as the
    ''' menu anchor.
    ''' </summary>
    Private _xPoint As Integer
    Private _yPoint As Integer
    ''' <summary>
    ''' Key last loaded by SetProjectModeAndKey. It starts empty, so the first call always loads.
    ''' </summary>
    Private _prevPKey As String = String.Empty

    Dim _htmlDocument As IHTMLDocument2

    ''' <summary>
    ''' Raised by SetProjectModeAndKey unless the change came from the list, carrying the new mode
    ''' and key to listeners.
    ''' </summary>
    Event SetChatroomValue(ByVal projectmode As String, ByVal key As String)
    ''' <summary>
    ''' Modified date of the last task placed on the page; InitializeTaskVariable resets it.
    ''' </summary>
    Dim _lastDate As Date
    Dim OMDB As BELREDOR.OMDB.OMRepository

    ''' <summary>
    ''' Selected menu key: "M" and "A" for the two built-in entries, otherwise a chat room key.
    ''' ChangeSelectChatRoom derives TaskMode from it.
    ''' </summary>
    Public TaskKey As String

    ''' <summary>
    ''' Mode paired with TaskKey. ChangeSelectChatRoom sets "D" for the M and A keys and "C" for
    ''' chat rooms; OpenTask also reacts to "B" and "U".
    ''' </summary>
    Public TaskMode As String

    ''' <summary>
    ''' True for the due-date view and False for status columns. GetTaskDueStatus, ChangeTaskCount
    ''' and HideMessageLoader read it, and LoadListTask sets it True.
    ''' </summary>
    Public IsDueDateView As Boolean = True

    ''' <summary>
    ''' In list view, AppendTask writes list rows only and skips the board column logic.
    ''' </summary>
    Public IsListView As Boolean = False
    ''' <summary>
    ''' Page size for every task query. It is also the threshold that decides whether more list
    ''' pages exist.
    ''' </summary>
    Private _pageCount As Int16 = 20
    ''' <summary>
    ''' Page counter for the list view: 0 for the first page, then advanced by one per full page by
    ''' LoadMoreListTasks, so it counts pages rather than rows.
    ''' </summary>
    Private _listOffset As Integer = 0
    ''' <summary>
    ''' Guard against overlapping LoadMoreListTasks calls from repeated scroll events.
    ''' </summary>
    Private _listLoadingMore As Boolean = False
    ''' <summary>
    ''' Set once a list page comes back shorter than _pageCount. After that, further scroll loads
    ''' only hide the loader.
    ''' </summary>
    Private _listAllLoaded As Boolean = False
    ''' <summary>
    ''' Compared case-insensitively with "closed", which switches list queries to closed tasks. Any
    ''' other value leaves the normal open-task query.
    ''' </summary>
    Private _listStatusFilter As String = String.Empty
    Private _filterText As String = String.Empty
    Private _searchVal As String = String.Empty
    Private _assignee As Long = 0 '-1 For AWAITING ASSIGNMENT, 0 For No Filter, UserID For given user 
    Private _includeholdClosedTasks As Boolean = True
    Private _includeClosedTasks As Boolean = False
    Private _isShowingHoldTasks As Boolean = False
    ''' <summary>
    ''' Task under the last right-click, held as a string. With _source and _remoteServerID it is
    ''' the target of discuss, edit, duplicate and delete.
    ''' </summary>
    Private _taskId As String
    Private _source As String
    Private _remoteServerID As Long = 0
    ''' <summary>
    ''' One-shot flags armed by ShowContextMenu or ShowDefaultMenu and consumed by the next
    ''' right-button mousedown.
    ''' </summary>
    Private _showMenu As Boolean
    Private _showDefaultMenu As Boolean
    ''' <summary>
    ''' Comma-joined names of all task statuses, filled on load and passed to scripts that build or
    ''' clear status columns.
    ''' </summary>
    Private _taskStatus As String
    ''' <summary>
    ''' Local count of cards per column name. ChangeTaskCount compares it with database totals to
    ''' decide whether a column's "more" loader is shown.
    ''' </summary>
    Private _taskStatusCount As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Task ID of the last card appended to each column. LoadMoreTask passes it as that column's
    ''' paging cursor.
    ''' </summary>
    Private _lastTaskIDs As New Dictionary(Of String, Long)
    ''' <summary>
    ''' Index-aligned with _chatRoomNames: 0 is "M", 1 is "A", then chat rooms in name order, as
    ''' built by GetTaskBoardMainNewHtml.
    ''' </summary>
    Private _chatRoomKeys As New List(Of String)
    Private _chatRoomNames As New List(Of String)
    ''' <summary>
    ''' While True, cboChatRoom_SelectionChanged ignores selection changes, so a selection made by
    ''' code is not echoed back to the page.
    ''' </summary>
    Private _suppressComboChange As Boolean = False


    ''' <summary>
    ''' Double buffering is turned on for the form and every child control. Func.GetResourceImage
    ''' picks the icon image from a pair of resources.
    ''' </summary>
    Sub New()
        InitializeComponent()
        Me.DoubleBuffered = True
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
        lblOMicon.Image = BELREDOR.Common.Func.GetResourceImage(My.Resources.task_board_w, My.Resources.task_grey)
    End Sub

    ''' <summary>
    ''' The tray icon is shown or hidden first, then the field is updated so FormClosing sees the
    ''' new setting. The value is stored as "True" or "False" text, which Loadsettings reads back
    ''' with CBool.
    ''' </summary>
    Public Sub SetLoadChange(ByVal enable As Boolean)
        Try
            ShowTaskBoardTrayIcon(enable)

            _isLoadEnabled = enable

            OMDB.SaveSettingstoDB("LoadStartupInTaskBoard", CStr(enable))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When separate windows are turned on and the host's list area currently shows a TaskList, the
    ''' host is switched back to the user list.
    ''' </summary>
    Public Sub SetSeparateWindowChange(ByVal enable As Boolean)
        Try
            OMDB.SaveSettingstoDB("SeparateWindowTaskBoard", CStr(enable))

            If enable = True Then
                Dim listform As BELREDOR.Plugin.List = ModCommon.PLUGIN_HOST.GetListForm()

                If listform IsNot Nothing AndAlso listform.[GetType]().Equals(GetType(TaskList)) Then
                    ModCommon.PLUGIN_HOST.ShowUserList()
                End If
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Alt+N opens a new task through the Long overload of OpenTask, because the Integer 0 widens
    ''' to Long, which wins over the String overload. Alt+E edits the task stored by the last
    ''' context-menu call. Other keys pass through untouched.
    ''' </summary>
    Private Sub WebTask_keydown(ByVal pEvtObj As IHTMLEventObj)
        Try
            If pEvtObj.altKey = True Then
                Select Case pEvtObj.keyCode
                    Case Keys.N
                        OpenTask(0, "")
                        CObj(pEvtObj).SuppressKeyPress = True
                    Case Keys.E
                        EditTask()
                        CObj(pEvtObj).SuppressKeyPress = True
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the right button (MSHTML button value 2) acts. The menu shown depends on which flag was
    ''' armed just before: a task card's menu with edit, delete, discuss and duplicate, or the
    ''' default menu with those items hidden. With neither flag set, nothing opens.
    ''' </summary>
    Private Sub WebTaskBoard_mousedown(ByVal pEvtObj As IHTMLEventObj)
        Try
            If pEvtObj.button = 2 Then
                _xPoint = pEvtObj.clientX
                _yPoint = pEvtObj.clientY

                ' Each flag is cleared as it is used, so a later right-click on empty space does
                ' not reuse a stale task menu.
                If _showMenu = True Then
                    _showMenu = False

                    mnuDeleteTask.Visible = True
                    mnuEditTask.Visible = True
                    mnuDiscuss.Visible = True
                    mnuDuplicateTask.Visible = True
                    mnuEditEventSep.Visible = True

                    mnuTaskBoard.Show(webTaskBoard, New Point(_xPoint, _yPoint))
                End If

                If _showDefaultMenu = True Then
                    _showDefaultMenu = False

                    mnuDeleteTask.Visible = False
                    mnuEditTask.Visible = False
                    mnuDiscuss.Visible = False
                    mnuDuplicateTask.Visible = False
                    mnuEditEventSep.Visible = False

                    mnuTaskBoard.Show(webTaskBoard, New Point(_xPoint, _yPoint))
                End If
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the column's loading image and lets it paint with DoEvents, then fetches the next page
    ''' for column id.
    ''' </summary>
    Public Sub ShowMoreTask(ByVal id As String, ByVal isDueView As Boolean)
        Try
            webTaskBoard.Document.InvokeScript("showprevmsgloaderimg", New String() {id})
            Application.DoEvents()

            LoadMoreTask(id, IsDueDateView, True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records the target, then opens it through EditTask. EditTask sets the task-board view flag
    ''' True first and this method sets it False afterwards, so False is the final state.
    ''' </summary>
    Public Sub OpenTask(ByVal id As String, ByVal source As String, Optional ByVal remoteServerID As Long = 0)
        Try
            _taskId = id
            _source = source
            _remoteServerID = remoteServerID

            EditTask()

            ModCommon.PLUGIN_HOST.SetTaskBoardView(False)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub OpenNewTask()
        Try
            OpenTask(0, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Arms the default menu for the next right-click and disarms the task menu.
    ''' </summary>
    Public Sub ShowDefaultMenu()
        Try
            _showMenu = False
            _showDefaultMenu = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores which task the next right-click menu acts on; the menu itself opens in
    ''' WebTaskBoard_mousedown.
    ''' </summary>
    Public Sub ShowContextMenu(ByVal id As String, ByVal source As String, Optional ByVal remoteServerID As Long = 0)
        Try
            _taskId = id
            _source = source
            _remoteServerID = remoteServerID
            _showMenu = True
            _showDefaultMenu = False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Skipped while minimized, since the bounds then do not describe the usable window. The state
    ''' is saved whenever it changes, but position and size only in the normal state, so maximizing
    ''' never overwrites the restore bounds. Each value is written only when it differs from its
    ''' cached field, which limits database writes to real changes.
    ''' </summary>
    Private Sub SaveWindowSizeLocation()
        Try
            If WindowState <> FormWindowState.Minimized Then
                Dim packets As New List(Of Settings)
                Dim newWindowState As String = "N"

                If WindowState = FormWindowState.Maximized Then
                    newWindowState = "M"
                End If

                If Not _windowState.Equals(newWindowState) Then
                    _windowState = newWindowState
                    OMDB.SaveSettingstoDB("TaskBoardWindowState", newWindowState)
                End If

                If _top <> Top Then
                    If newWindowState = "N" Then
                        _top = CShort(Top)
                        OMDB.SaveSettingstoDB("TaskBoardTop", CStr(Top))
                    End If
                End If

                If _left <> Left Then
                    If newWindowState = "N" Then
                        _left = CShort(Left)
                        OMDB.SaveSettingstoDB("TaskBoardLeft", CStr(Left))
                    End If
                End If

                If _width <> Width Then
                    If newWindowState = "N" Then
                        _width = CShort(Width)
                        OMDB.SaveSettingstoDB("TaskBoardWidth", CStr(Width))
                    End If
                End If

                If _height <> Height Then
                    If newWindowState = "N" Then
                        _height = CShort(Height)
                        OMDB.SaveSettingstoDB("TaskBoardHeight", CStr(Height))
                    End If
                End If

                If packets.Count > 0 Then
                    OMDB.SaveSettings(packets)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maximum size is capped to the screen working area. A saved state of "M" maximizes the form
    ''' and tags lblMax, so that ShowTaskBoardWindow later restores it maximized.
    ''' </summary>
    Public Sub SetWindowSizeLocation()
        Try
            MaximumSize = BELREDOR.Common.Modcommon.SystemScreenWorkingAreaSize(Me)

            If _windowState.Equals("M") Then
                Location = New Point(0, 0)
                Size = MaximumSize
                WindowState = FormWindowState.Maximized

                lblMax.Tag = "Max"
            Else

                lblMax.Tag = ""
            End If

            ' Without a saved size the form is centred on the virtual screen. For a 1920-wide
            ' screen and an 831-wide form, 960 - 415.5 = 544.5, which CShort rounds to the even
            ' value 544. With a saved size, the saved left and top are used, or 0 if they were
            ' never stored.
            If _width > 0 AndAlso _height > 0 Then
                Width = _width
                Height = _height
            Else
                _left = CShort(CDbl(BELREDOR.Common.Modcommon.SystemVirtualScreenWidth()) / 2 - CDbl(Me.Width) / 2)
                _top = CShort(CDbl(BELREDOR.Common.Modcommon.SystemVirtualScreenHeight()) / 2 - CDbl(Me.Height) / 2)
            End If

            Location = New Point(_left, _top)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the default captions when no languages are loaded. Otherwise every menu item and the
    ''' title are passed through ChangeLanguageForText.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount() = 0 Then
                Exit Sub
            End If

            mnuDiscuss.Text = ModCommon.ChangeLanguageForText("Discuss")
            mnuDeleteTask.Text = ModCommon.ChangeLanguageForText("Delete Task")
            mnuDuplicateTask.Text = ModCommon.ChangeLanguageForText("Duplicate Task")
            mnuEditTask.Text = ModCommon.ChangeLanguageForText("Edit Task")
            mnuExit.Text = ModCommon.ChangeLanguageForText("Exit")
            mnuLoadStartup.Text = ModCommon.ChangeLanguageForText("Display in systray")
            lblTitle.Text = String.Format("{0} - {1}", ModCommon.ChangeLanguageForText("Task Board"), BELREDOR.Common.Modcommon.PRODUCT_NAME)
            mnuNewTask.Text = ModCommon.ChangeLanguageForText("New Task")
            mnuOpen.Text = ModCommon.ChangeLanguageForText("Open")
            mnusyncnow.Text = ModCommon.ChangeLanguageForText("Sync Now")
            mnuTaskBoard.Text = ModCommon.ChangeLanguageForText("Task Board")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region "Due Date View"

    ''' <summary>
    ''' Creates the column entry at 1 when it is missing, so columns outside the defaults are
    ''' counted too.
    ''' </summary>
    Public Sub AddTaskCount(ByVal status As String)
        Try
            If _taskStatusCount.ContainsKey(status) Then
                _taskStatusCount(status) += 1
            Else
                _taskStatusCount.Add(status, 1)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Missing columns are ignored rather than created.
    ''' </summary>
    Public Sub RemoveTaskCount(ByVal status As String)
        Try
            If _taskStatusCount.ContainsKey(status) Then
                _taskStatusCount(status) -= 1
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses Dictionary.Add, which throws on an existing key, so it must run on an empty dictionary:
    ''' on load, or after the Clear in InitializeTaskVariable.
    ''' </summary>
    Private Sub AddDefaultStatus()
        Try
            _taskStatusCount.Add("Open", 0)
            _taskStatusCount.Add("Hold", 0)
            _taskStatusCount.Add("Closed", 0)
            _taskStatusCount.Add("Today", 0)
            _taskStatusCount.Add("Tomorrow", 0)
            _taskStatusCount.Add("Later", 0)
            _taskStatusCount.Add("OverDue", 0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Safe to call repeatedly. ChangeTaskCount uses it so that GetTaskStatusCount finds a key for
    ''' each status column the database reports.
    ''' </summary>
    Private Sub AddDefaultStatus(ByVal status As String)
        Try
            If Not _taskStatusCount.ContainsKey(status) Then
                _taskStatusCount.Add(status, 0)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The indexer throws for an unknown column. The exception is logged and the function falls
    ''' through to its default result of 0.
    ''' </summary>
    Private Function GetTaskStatusCount(ByVal status As String) As Integer
        Try
            Return _taskStatusCount(status)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Debug dump of the count dictionary to the console.
    ''' </summary>
    Private Sub PrintTaskStatusCount()
        Try
            Console.WriteLine("------------PrintTaskStatusCount--------------")
            For Each key As String In _taskStatusCount.Keys
                Console.WriteLine(key & "=> " & _taskStatusCount.Item(key))
            Next
            Console.WriteLine("----------------------------------------------")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites any earlier ID, so after a page is appended each column holds the ID of its last
    ''' card.
    ''' </summary>
    Private Sub AddLastTaskID(ByVal status As String, ByVal taskID As Long)
        Try
            If _lastTaskIDs.ContainsKey(status) Then
                _lastTaskIDs(status) = taskID
            Else
                _lastTaskIDs.Add(status, taskID)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 0 means there is no cursor yet, which LoadMoreTask treats as a column's first page.
    ''' </summary>
    Private Function GetLastTaskID(ByVal status As String) As Long
        Try
            If _lastTaskIDs.ContainsKey(status) Then
                Return _lastTaskIDs(status)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return 0
    End Function

#End Region

    ''' <summary>
    ''' Start-up order matters. The page must be written before styles and script are injected, and
    ''' Loadsettings must fill the bounds fields before SetWindowSizeLocation uses them. The saved
    ''' chat room must also be selected before duedatetask asks the page to load. OMDB stays Nothing
    ''' when OM_DB_PATH is empty, so later settings calls end in their catch blocks.
    ''' </summary>
    Private Sub TaskBoard_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Dim objOTTaskStatus As New OTTaskStatus()

            TaskKey = "M"
            TaskMode = "D"

            ChangeLanguage()

            If Not OM_DB_PATH.Equals("") Then
                OMDB = New OMRepository(OM_DB_PATH)
            End If
            AddDefaultStatus()
            NotifyIcon1.ContextMenuStrip = mnuTray
            NotifyIcon1.Text = BELREDOR.Common.Modcommon.PRODUCT_NAME
            NotifyIcon1.Icon = My.Resources.task_new2_2_
            ' Status names are joined with commas; statuses Open, Hold and Closed give
            ' "Open,Hold,Closed".
            Dim taskstatusarg As List(Of OTTaskStatusArgs) = objOTTaskStatus.GetTaskStatusList(OTDB, "", 0)
            If taskstatusarg IsNot Nothing AndAlso taskstatusarg.Count > 0 Then
                _taskStatus = String.Join(",", taskstatusarg.Select(Function(r) r.TaskStatusName).ToArray())
            End If

            BrowserControlDocumentWrite()
            AssignStyleSheet(webTaskBoard)
            SetTemplateColor()
            Loadsettings()
            SetWindowSizeLocation()
            AddHandlers()
            MinimumSize = New Size(831, 665)
            StartPosition = FormStartPosition.CenterScreen

            ChangeSelectChatRoom()

            webTaskBoard.Document.InvokeScript("duedatetask", New String() {_taskStatus})
            LoadChatRoomComboBox()

        Catch ex As Exception

            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the saved key, defaulting to "M". Keys "M" and "A" select mode "D"; any other key is a
    ''' chat room and selects "C". The page is told the key, and the WinForms combo is synced under
    ''' the suppress flag only when the key is in _chatRoomKeys and the combo already has an item at
    ''' that index.
    ''' </summary>
    Public Sub ChangeSelectChatRoom()
        Try
            Dim objOTSettings As New OTSettings()
            Dim taskboard_selected_menu_key As String = objOTSettings.GetSettingValue(OTDB, "taskboard_selected_menu_key")
            If String.IsNullOrEmpty(taskboard_selected_menu_key) Then
                taskboard_selected_menu_key = "M"
            End If
            Dim taskboard_selected_menu_mode As String
            If taskboard_selected_menu_key = "M" OrElse taskboard_selected_menu_key = "A" Then
                taskboard_selected_menu_mode = "D"
            Else
                taskboard_selected_menu_mode = "C"
            End If
            TaskMode = taskboard_selected_menu_mode
            TaskKey = taskboard_selected_menu_key
            webTaskBoard.Document.InvokeScript("setvaluetochatroom", New String() {taskboard_selected_menu_key})

            Dim idx As Integer = _chatRoomKeys.IndexOf(taskboard_selected_menu_key)
            If idx >= 0 AndAlso cboChatRoom.CBox.Items.Count > idx Then
                _suppressComboChange = True
                cboChatRoom.CBox.SelectedIndex = idx
                _suppressComboChange = False
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A hidden or minimized window is made visible and restored to maximized when lblMax carries
    ''' "Max", otherwise to normal. In every case it is activated, raised and focused through user32
    ''' calls, then its bounds are re-applied from the saved fields.
    ''' </summary>
    Public Sub ShowTaskBoardWindow()
        Try
            If WindowState = FormWindowState.Minimized OrElse Visible = False Then
                Visible = True

                If WindowState <> FormWindowState.Maximized Then
                    If lblMax.Tag = "Max" Then
                        WindowState = FormWindowState.Maximized
                    Else
                        WindowState = FormWindowState.Normal
                    End If
                End If

                Show()
                Activate()
                BringToFront()
                MakeWindowTop(Me.Handle)

                SetFocus(Me.Handle)
            Else
                Activate()
                BringToFront()
                MakeWindowTop(Me.Handle)

                SetFocus(Me.Handle)
            End If

            SetWindowSizeLocation()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As EventArgs) Handles mnuOpen.Click
        Try
            ShowTaskBoardWindow()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "Initialize"

    ''' <summary>
    ''' Win32 SetFocus, called with the form handle after MakeWindowTop.
    ''' </summary>
    Private Declare Function SetFocus Lib "user32.dll" (ByVal hwnd As Int32) As Int32

    Public Sub ShowTaskBoardTrayIcon(ByVal enable As Boolean)
        Try
            NotifyIcon1.Visible = enable
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Check TaskBoard Window Resize"

    ''' <summary>
    ''' Guards against a disposed browser or one with no document, since size changes can arrive
    ''' before the page exists or after it is torn down.
    ''' </summary>
    Private Sub TaskBoard_ClientSizeChanged(sender As Object, e As EventArgs) Handles Me.ClientSizeChanged
        Try
            If webTaskBoard.IsDisposed = False Then
                If Not webTaskBoard.Document Is Nothing Then
                    webTaskBoard.Document.InvokeScript("setscreenheight")

                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Reads the seven window and startup settings in one query. Short.TryParse leaves a bounds
    ''' field at 0 on bad text, which SetWindowSizeLocation treats as no saved size. CBool throws on
    ''' text that is not a boolean, which skips the rest of this method.
    ''' </summary>
    Private Sub Loadsettings()
        Try
            Dim packets As List(Of Settings) = OMDB.GetSettingsValue(New String() {"TaskBoardWidth", "TaskBoardHeight", "TaskBoardTop", "TaskBoardLeft", "TaskBoardWindowState", "LoadStartupInTaskBoard", "SeparateWindowTaskBoard"}, False)

            If packets IsNot Nothing AndAlso packets.Count > 0 Then
                For Each tmpPacket As Settings In packets
                    Select Case tmpPacket.Type
                        Case "TaskBoardWidth"
                            Short.TryParse(tmpPacket.Value, _width)
                        Case "TaskBoardHeight"
                            Short.TryParse(tmpPacket.Value, _height)
                        Case "TaskBoardTop"
                            Short.TryParse(tmpPacket.Value, _top)
                        Case "TaskBoardLeft"
                            Short.TryParse(tmpPacket.Value, _left)
                        Case "TaskBoardWindowState"
                            _windowState = tmpPacket.Value
                        Case "LoadStartupInTaskBoard"
                            _isLoadEnabled = CBool(tmpPacket.Value)
                        Case "SeparateWindowTaskBoard"
                            ModCommon.IS_SEPARATE_WINDOW_ENABLED = CBool(tmpPacket.Value)

                    End Select
                Next
            End If

            mnuLoadStartup.Checked = _isLoadEnabled
            ShowTaskBoardTrayIcon(_isLoadEnabled)

            ' The page receives the separate-window flag, converted by Func.CBit and then CStr.
            webTaskBoard.Document.InvokeScript("setsettings", New String() {CStr(BELREDOR.Common.Func.CBit(ModCommon.IS_SEPARATE_WINDOW_ENABLED))})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the update on the form's UI thread, so the caller may run on any thread.
    ''' </summary>
    Private Sub OnUpdateSyncStatus(ByVal status As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() webTaskBoard.Document.InvokeScript("updatesyncstatus", New String() {status})))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through BeginInvoke. The IDs are joined with commas for the page, so
    ''' {12, 15} becomes "12,15". ChangeTaskCount then refreshes the headers from database totals.
    ''' </summary>
    Private Sub OnDeletedTasks(ByVal taskIDs() As Long, ByVal source As String, ByVal remoteServerID As Long)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              ' Each card still on the board lowers its column's
                                              ' count before it goes.
                                              For Each taskID As Long In taskIDs
                                                  Dim prevStatus As String = CStr(webTaskBoard.Document.InvokeScript("getprevtaskstatusdue", New String() {CStr(taskID), CStr(remoteServerID)}))
                                                  If Not String.IsNullOrEmpty(prevStatus) Then RemoveTaskCount(prevStatus)
                                              Next
                                              webTaskBoard.Document.InvokeScript("deletetaskboard", New String() {String.Join(",", taskIDs), CStr(remoteServerID)})
                                              ChangeTaskCount()
                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the native combo whenever the page finishes loading.
    ''' </summary>
    Private Sub OnWebTaskBoardDocumentCompleted(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs)
        Try
            LoadChatRoomComboBox()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tasks from a reload are appended with isNewTask True, so they also reach appendlisttask. On
    ''' the board, a card that already exists is edited in place rather than duplicated.
    ''' </summary>
    Private Sub OnReloadTasks(ByVal oTasks As List(Of OTProjectTaskArgs), ByVal noNeedSorting As Boolean, ByVal remoteServerID As Long)
        Try
            BeginInvoke(New MethodInvoker(Sub() AppendTask(oTasks, , , remoteServerID, True)))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes only when the signing-off user is the current one. _exit makes FormClosing close for
    ''' real instead of hiding to the tray, and the global form reference is cleared so a new board
    ''' can be created later.
    ''' </summary>
    Public Sub OnUserSignOff(ByVal u As UserInfo)
        Dim tmpuserInfo As UserInfo = UserServices.GetCurrentUser()

        Try
            If u.Key = tmpuserInfo.Key Then
                TASK_BOARD_FORM = Nothing
                _exit = True
                Close()
                [Dispose](True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Colours are applied first. A new theme sheet is then appended after the earlier ones, so its
    ''' rules win the cascade at equal specificity. The background is set last.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetTemplateColor()
            AppendStyleSheet(webTaskBoard)
            SetBackgroundColor()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The body class becomes "task-board" or "task-board dark-theme". The board sheet is created
    ''' at the end of the sheet list. In dark theme it carries the dark board CSS, the common theme
    ''' CSS and the scrollbar CSS, and a second sheet after it holds the list dark CSS. Each call
    ''' adds new sheets rather than replacing old ones.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.IsDisposed Then
                Exit Sub
            End If

            If wBrowser.Document Is Nothing Then
                Exit Sub
            End If
            Dim className As String = "task-board"

            If Template.IS_DARK_THEME Then
                className += " dark-theme"
            End If

            wBrowser.Document.InvokeScript("setbodyclassname", New String() {className})
            Dim id As IHTMLDocument2 = wBrowser.Document.DomDocument

            Dim ss As IHTMLStyleSheet = id.createStyleSheet("", id.styleSheets.length)
            Dim newCss As String = TaskBoardHtmlHelper.GetSlimScrollBarCSS()

            If Template.IS_DARK_THEME Then
                newCss = TaskBoardHtmlHelper.GetTaskBoardNewDarkThemeCss() + BELREDOR.Common.Func.GetCommonThemeCSS() + vbCrLf + newCss
                Dim darkSS As IHTMLStyleSheet = id.createStyleSheet("", id.styleSheets.length)

                darkSS.cssText = TaskBoardHtmlHelper.GetTaskListDarkThemeCss()
            End If

            ss.cssText = newCss

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one header rule per status from a local source ("" or "ot"). A status with BgColor
    ''' "#1e88e5" and no text colour yields ".&lt;name&gt;-header{background: #1e88e5;}", where the
    ''' name comes from ToCSSName. Statuses from other sources get no rule, and no sheet is created
    ''' when no rule was built.
    ''' </summary>
    Private Sub AppendStatusStyleSheet()
        Try
            Dim objOTTaskStatus As New OTTaskStatus()
            Dim sBuilder As New StringBuilder()

            Dim targs As List(Of OTTaskStatusArgs) = objOTTaskStatus.GetTaskStatusList(OTDB, "-1", 0)
            If targs Is Nothing OrElse targs.Count = 0 Then
                Exit Sub
            End If

            For Each item As OTTaskStatusArgs In targs

                Select Case item.Source
                    Case "", "ot"
                        sBuilder.AppendFormat(".{0}-header", ToCSSName(item.TaskStatusName, item.RemoteServerID))
                        sBuilder.Append("{")

                        sBuilder.AppendFormat("background: {0};", item.BgColor)

                        If Not String.IsNullOrEmpty(item.TextColor) Then
                            sBuilder.AppendFormat("color: {0};", item.TextColor)
                        End If

                        sBuilder.Append("}")
                End Select
            Next

            If sBuilder.Length > 0 Then
                Dim id As IHTMLDocument2 = webTaskBoard.Document.DomDocument
                Dim ss As IHTMLStyleSheet = id.createStyleSheet("", id.styleSheets.length)

                ss.cssText = sBuilder.ToString()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetBackgroundColor()
        Try
            SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The page is written only while the browser has no document, and the scripting object is
    ''' likewise assigned only once.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If webTaskBoard.Document Is Nothing Then
                Dim content As String = $"<html><body>{GetTaskBoardMainNewHtml()}</body></html>"

                webTaskBoard.DocumentText = content
                webTaskBoard.Document.Write(content)
            End If

            If webTaskBoard.ObjectForScripting Is Nothing Then
                webTaskBoard.ObjectForScripting = _taskboardScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refills the native combo from _chatRoomNames and selects the entry for TaskKey, or the first
    ''' ("My") when the key is unknown. With an empty list, setting index 0 throws. The suppress
    ''' flag is also reset in the catch, since leaving it True would make the selection handler
    ''' ignore all later user choices.
    ''' </summary>
    Private Sub LoadChatRoomComboBox()
        Try
            _suppressComboChange = True
            cboChatRoom.CBox.Items.Clear()

            For Each roomName As String In _chatRoomNames
                cboChatRoom.CBox.Items.Add(roomName)
            Next

            Dim idx As Integer = _chatRoomKeys.IndexOf(TaskKey)
            cboChatRoom.CBox.SelectedIndex = If(idx >= 0, idx, 0)
            _suppressComboChange = False
            PositionChatRoomCombo()
        Catch ex As Exception
            _suppressComboChange = False
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The WinForms combo stays hidden; the page draws its own combo through initChatroomCombo.
    ''' </summary>
    Private Sub PositionChatRoomCombo()
        Try
            cboChatRoom.Visible = False
            If webTaskBoard.Document IsNot Nothing Then
                webTaskBoard.Document.InvokeScript("initChatroomCombo")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the selected index to its key and passes that key to the page's changeselectchatroom as
    ''' both arguments. Out-of-range indexes, including -1 for no selection, are ignored.
    ''' </summary>
    Private Sub cboChatRoom_SelectionChanged(sender As Object, e As EventArgs)
        Try
            If _suppressComboChange Then Return
            Dim idx As Integer = cboChatRoom.CBox.SelectedIndex
            If idx < 0 OrElse idx >= _chatRoomKeys.Count Then
                Exit Sub
            End If
            Dim selKey As String = _chatRoomKeys(idx)
            If webTaskBoard.Document IsNot Nothing Then
                webTaskBoard.Document.InvokeScript("changeselectchatroom", New String() {selKey, selKey})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the last-date marker, the column counts and the paging cursors, then re-seeds the
    ''' seven default columns. With wantClearTasks, the cards of the current view are cleared too:
    ''' list rows, the four due-date columns, or the status columns named in _taskStatus.
    ''' </summary>
    Public Sub InitializeTaskVariable(Optional ByVal wantClearTasks As Boolean = False)
        Try
            _lastDate = #1/1/1900#
            _taskStatusCount.Clear()
            _lastTaskIDs.Clear()
            AddDefaultStatus()

            If wantClearTasks Then
                If IsListView Then
                    webTaskBoard.Document.InvokeScript("clearlisttasks")
                Else
                    If IsDueDateView Then
                        webTaskBoard.Document.InvokeScript("clearduedatetasks")
                    Else
                        webTaskBoard.Document.InvokeScript("clearstatustasks", New String() {_taskStatus})
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pages a single column. id is both the column name and the filter text, and the column's last
    ''' task ID serves as the cursor, so offset stays 0. The search mode follows the view:
    ''' EXCEPT_CLOSED_TASKS for due date, STATUS_TASKS for status. A zero cursor means this is the
    ''' column's first page, so the scroll listener is installed.
    ''' </summary>
    Public Sub LoadMoreTask(ByVal id As String, ByVal isDueView As Boolean, Optional ByVal showmore As Boolean = False)
        Try
            Dim objTaskProject As New OTProjectTask()
            Dim oTasks As List(Of OTProjectTaskArgs)
            Dim lastSearchVal As String = _searchVal

            If id <> _filterText Then
                _filterText = id
            End If

            Dim offset As Integer = 0
            Dim lastID As Long = GetLastTaskID(id)

            If IsDueDateView Then
                lastSearchVal = "EXCEPT_CLOSED_TASKS"
            Else
                lastSearchVal = "STATUS_TASKS"
            End If

            ' The negated isDueView flag and the column's cursor are passed to the filter query.
            oTasks = objTaskProject.GetProjectTaskListFilter(OTDB, OT_USER_ID, TaskMode, TaskKey, UserServices.GetCurrentUserID(), offset, _pageCount, lastSearchVal, _assignee, _includeClosedTasks, _isShowingHoldTasks, ModCommon.UserID(TaskKey), UserServices.GetChatRoomKey(TaskKey), "", _includeholdClosedTasks, id, Not isDueView, lastID, False)

            AppendTask(oTasks, showmore, id)

            If lastID = 0 Then
                webTaskBoard.Document.InvokeScript("setScrollListener")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the first page for the current key and view. offset is fixed at 0, so the scroll
    ''' listener is installed on every call.
    ''' </summary>
    Public Sub LoadTask()
        Try
            Dim objTaskProject As New OTProjectTask()
            Dim oTasks As List(Of OTProjectTaskArgs)
            Dim lastSearchVal As String = _searchVal

            Dim offset As Integer = 0

            If IsDueDateView Then
                lastSearchVal = "EXCEPT_CLOSED_TASKS"
            Else
                lastSearchVal = "STATUS_TASKS"
            End If

            oTasks = objTaskProject.GetProjectTaskList(OTDB, OT_USER_ID, TaskMode, TaskKey, UserServices.GetCurrentUserID(), offset, _pageCount, lastSearchVal, _assignee, _includeClosedTasks, _isShowingHoldTasks, ModCommon.UserID(TaskKey), UserServices.GetChatRoomKey(TaskKey), "", _includeholdClosedTasks, True, False)

            AppendTask(oTasks)

            If offset = 0 Then
                webTaskBoard.Document.InvokeScript("setScrollListener")
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#Region "List View Infinite Scroll"

    ''' <summary>
    ''' Starts the list from scratch: view flags, counts, rows and paging state are all reset before
    ''' the first page is fetched.
    ''' </summary>
    Public Sub LoadListTask()
        Try
            IsListView = True
            IsDueDateView = True

            InitializeTaskVariable(True)

            _listOffset = 0
            _listAllLoaded = False
            _listLoadingMore = False

            Dim lastSearchVal As String = "STATUS_TASKS"
            Dim includeClosed As Boolean = _includeClosedTasks
            ' "Closed" and "CLOSED" both select CLOSED_TASKS and force closed tasks into the
            ' query.
            Dim isClosedFilter As Boolean = _listStatusFilter IsNot Nothing AndAlso _listStatusFilter.ToLower() = "closed"
            Dim isAllKey As Boolean = TaskKey = "A"

            If isClosedFilter Then
                lastSearchVal = "CLOSED_TASKS"
                includeClosed = True
            End If

            Dim oTasks = New OTProjectTask().GetProjectTaskList(OTDB, OT_USER_ID, TaskMode, TaskKey, UserServices.GetCurrentUserID(), 0, _pageCount, lastSearchVal, _assignee, includeClosed, _isShowingHoldTasks, ModCommon.UserID(TaskKey), UserServices.GetChatRoomKey(TaskKey), "", _includeholdClosedTasks, True, False)

            ' Counted before filtering, so page-fullness reflects what the query returned. With a
            ' page size of 20, a page of 20 rows that includes 5 old closed tasks shows 15 rows
            ' but still marks more pages to come.
            Dim fetchedCount As Integer = If(oTasks Is Nothing, 0, oTasks.Count)

            If isAllKey AndAlso Not isClosedFilter AndAlso oTasks IsNot Nothing Then
                Dim todayDate = Now.Date

                ' Under the "A" key, closed tasks are kept only when they were modified today.
                oTasks = oTasks.Where(Function(t) Not t.IsClosed OrElse t.ModifiedDate.Date = todayDate).ToList()
            End If

            AppendTask(oTasks)

            ' A short page or no result ends paging; a full page moves the counter to page 1.
            If oTasks Is Nothing OrElse fetchedCount < _pageCount Then
                _listAllLoaded = True
            Else
                _listOffset = 1
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early, hiding the loader, when all pages are loaded or a load is already running.
    ''' Otherwise it fetches page _listOffset with the same filter rules as LoadListTask and
    ''' advances the counter only on a full page.
    ''' </summary>
    Public Sub LoadMoreListTasks()
        Try
            If _listAllLoaded OrElse _listLoadingMore Then
                webTaskBoard.Document.InvokeScript("hidelistloader")
                Exit Sub
            End If

            _listLoadingMore = True

            Dim lastSearchVal As String = "STATUS_TASKS"
            Dim includeClosed As Boolean = _includeClosedTasks
            Dim isClosedFilter As Boolean = _listStatusFilter IsNot Nothing AndAlso _listStatusFilter.ToLower() = "closed"
            Dim isAllKey As Boolean = TaskKey = "A"

            If isClosedFilter Then
                lastSearchVal = "CLOSED_TASKS"
                includeClosed = True
            End If

            Dim oTasks = New OTProjectTask().GetProjectTaskList(OTDB, OT_USER_ID, TaskMode, TaskKey, UserServices.GetCurrentUserID(), _listOffset, _pageCount, lastSearchVal, _assignee, includeClosed, _isShowingHoldTasks, ModCommon.UserID(TaskKey), UserServices.GetChatRoomKey(TaskKey), "", _includeholdClosedTasks, True, False)
            Dim fetchedCount As Integer = If(oTasks Is Nothing, 0, oTasks.Count)

            If isAllKey AndAlso Not isClosedFilter AndAlso oTasks IsNot Nothing Then
                Dim todayDate = Now.Date

                oTasks = oTasks.Where(Function(t) Not t.IsClosed OrElse t.ModifiedDate.Date = todayDate).ToList()
            End If

            AppendTask(oTasks)

            If oTasks Is Nothing OrElse fetchedCount < _pageCount Then
                _listAllLoaded = True
            Else
                _listOffset += 1
            End If

            webTaskBoard.Document.InvokeScript("hidelistloader")
            ' Cleared both here and in the catch, so one failed load does not block later scroll
            ' loads.
            _listLoadingMore = False
        Catch ex As Exception
            LogData(ex)
            _listLoadingMore = False
        End Try
    End Sub

    ''' <summary>
    ''' A null filter becomes empty. The filter is stored in any view but reloads only in list view;
    ''' otherwise LoadListTask picks it up later.
    ''' </summary>
    Public Sub SetListStatusFilter(ByVal filterVal As String)
        Try
            _listStatusFilter = If(filterVal, "")

            If IsListView Then
                LoadListTask()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Debug dump of the page body to the console.
    ''' </summary>
    Private Sub PrintTask()
        Console.WriteLine(webTaskBoard.Document.Body.InnerHtml)
    End Sub

    ''' <summary>
    ''' Reveals the column's "more" control, then shows the loader only while fewer cards are loaded
    ''' than exist: totalcount 45 with taskcount 20 shows it, and 20 of 20 hides it. DoEvents lets
    ''' the page repaint at once.
    ''' </summary>
    Private Sub ShowTaskLoader(ByVal totalcount As Integer, ByVal taskcount As Integer, ByVal id As String)
        Try
            webTaskBoard.Document.InvokeScript("showmoretask", New String() {id})

            If taskcount < totalcount Then
                webTaskBoard.Document.InvokeScript("showprevmsgloaderinfo", New String() {id})
            Else
                webTaskBoard.Document.InvokeScript("hideprevmsgloader", New String() {id})
            End If

            Application.DoEvents()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Central path for putting tasks on the page. Each task gets a status name, then either a list
    ''' row (list view or new tasks) or a board card placed by the "due|column|class" string from
    ''' GetTaskDueStatus. Board placement also updates column counts and cursors, and
    ''' ChangeTaskCount refreshes the headers at the end. Empty input only hides loaders: the one
    ''' column when paging, otherwise every column.
    ''' </summary>
    Private Sub AppendTask(ByVal oTasks As List(Of OTProjectTaskArgs), Optional ByVal showmore As Boolean = False, Optional tabname As String = "", Optional ByVal remoteServerID As Long = 0, Optional ByVal isNewTask As Boolean = False)
        Try
            If oTasks Is Nothing OrElse oTasks.Count = 0 Then
                If showmore Then
                    webTaskBoard.Document.InvokeScript("hideprevmsgloader", New String() {tabname})
                Else
                    HideMessageLoader()
                End If

                Exit Sub
            End If

            If oTasks.Count = 0 Then
                Exit Sub
            End If

            Dim sourcePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.high_priority, "high_priority.png")
            Dim lowSourcePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.low_priority, "low_priority.png")
            Dim meetingPath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.meeting_16, "meeting_16.png")

            Dim objTaskStatus As New OTTaskStatus()

            Dim isTaskExists As Boolean = False
            Dim dueStatus As String
            Dim dueStatusReturnValue As String
            Dim preTaskStatus As String
            Dim currentUserID As Long = UserServices.GetCurrentUserID()
            Dim recentUserKeys As String() = PLUGIN_HOST.GetNewRecentUserKeys()
            Dim currentDate As String = Now.Date.ToString("yyyyMMdd")

            Dim addTaskCountValue() As String = Nothing

            ' Defaults are looked up by the first task's source. A meeting source "mt" is turned
            ' into "", which matches default statuses of any source.
            Dim source As String = oTasks(0).Source

            Dim isAdminUser As Boolean

            If TaskMode = "C" Then
                isAdminUser = UserServices.IsCurrentUserChatroomAdmin(TaskKey)
            End If

            If source = "mt" Then
                source = ""
            End If

            Dim targs As List(Of OTTaskStatusArgs) = objTaskStatus.GetTaskStatusList(OTDB, "-1", -1)
            ' Takes the first system status of type O, C or H on the local server (remote ID 0)
            ' for that source. Each of the three names is Nothing when no such status exists.
            Dim defaultOpenStatusName As String = targs.Where(Function(s) s.SystemDefined = "O" AndAlso s.RemoteServerID = 0 AndAlso (s.Source = source OrElse String.IsNullOrEmpty(source))).Select(Function(s) s.TaskStatusName).FirstOrDefault()

            Dim defaultClosedStatusName As String = targs.Where(Function(s) s.SystemDefined = "C" AndAlso s.RemoteServerID = 0 AndAlso (s.Source = source OrElse String.IsNullOrEmpty(source))).Select(Function(s) s.TaskStatusName).FirstOrDefault()
            Dim defaultHoldStatusName As String = targs.Where(Function(s) s.SystemDefined = "H" AndAlso s.RemoteServerID = 0 AndAlso (s.Source = source OrElse String.IsNullOrEmpty(source))).Select(Function(s) s.TaskStatusName).FirstOrDefault()

            For Each oTask As OTProjectTaskArgs In oTasks
                Dim due As Short = 0

                preTaskStatus = String.Empty

                ' Blank names get a placeholder by source before HTML encoding, so every card and
                ' row has visible text.
                If String.IsNullOrEmpty(oTask.TaskName) Then
                    Select Case oTask.Source
                        Case "le"
                            oTask.TaskName = "Leave"
                        Case "mt"
                            oTask.TaskName = "Meeting"
                        Case Else
                            oTask.TaskName = "(Untitled)"
                    End Select
                End If

                oTask.TaskName = CStr(BELREDOR.Common.Func.HttpHtmlEncode(oTask.TaskName))
                ' Meetings are matched against statuses with an empty source, so "mt" is mapped to
                ' "" for this lookup.
                Dim assignee As String = If(oTask.Source = "mt", "", oTask.Source)

                Dim taskStatusTarg As OTTaskStatusArgs = targs.Where(Function(s) s.TaskStatusId = oTask.TaskStatusID AndAlso s.RemoteServerID = oTask.RemoteServerID AndAlso s.Source = assignee).FirstOrDefault()

                If taskStatusTarg IsNot Nothing Then
                    preTaskStatus = taskStatusTarg.TaskStatusName

                    ' A remote server's system status is shown under the matching local default
                    ' name, so open, closed and hold tasks from all servers share columns. A
                    ' remote status with SystemDefined "C" becomes defaultClosedStatusName.
                    If Not String.IsNullOrEmpty(taskStatusTarg.SystemDefined) AndAlso taskStatusTarg.RemoteServerID > 0 Then
                        Select Case taskStatusTarg.SystemDefined
                            Case "O"
                                preTaskStatus = defaultOpenStatusName
                            Case "C"
                                preTaskStatus = defaultClosedStatusName
                            Case "H"
                                preTaskStatus = defaultHoldStatusName
                        End Select
                    End If
                Else
                    ' Local tasks with an unknown status fall back to the default open status;
                    ' tasks from other sources stay empty until the next check.
                    If oTask.Source = "" OrElse oTask.Source = "ot" Then
                        preTaskStatus = defaultOpenStatusName
                    End If
                End If

                ' The last resort is the literal "Open" when no default open status exists.
                If String.IsNullOrEmpty(preTaskStatus) Then
                    preTaskStatus = If(String.IsNullOrEmpty(defaultOpenStatusName), "Open", defaultOpenStatusName)
                End If

                ' New tasks get a list row in every view. Only in list view does the loop stop
                ' after the row, so on the board a new task also goes through the card logic
                ' below.
                If IsListView OrElse isNewTask Then
                    Dim displayProjectName As String = If(String.IsNullOrEmpty(oTask.ProjectName), oTask.ChatRoomKey, oTask.ProjectName)
                    Dim statusColor As String = If(taskStatusTarg IsNot Nothing AndAlso Not String.IsNullOrEmpty(taskStatusTarg.BgColor), taskStatusTarg.BgColor, "")
                    Dim assigneeDisplay As String = ResolveAssigneeDisplayName(oTask)
                    Dim assigneePhoto As String = ResolveAssigneePhotoPath(oTask, assigneeDisplay)

                    Dim priorityValue As String = "Normal"
                    ' Priority numbers come from two enums: OTTaskPriority when IsOTTask is True
                    ' for the source, TaskPriority otherwise. Any value other than High or Low
                    ' shows "Normal".
                    If ModCommon.IsOTTask(oTask.Source) Then
                        If oTask.TaskPriority = OTTaskPriority.High Then priorityValue = "High"
                        If oTask.TaskPriority = OTTaskPriority.Low Then priorityValue = "Low"
                    Else
                        If oTask.TaskPriority = TaskPriority.High Then priorityValue = "High"
                        If oTask.TaskPriority = TaskPriority.Low Then priorityValue = "Low"
                    End If

                    ' Unset dates (MinValue, Nothing, or year 1900 and earlier) show "-". Other
                    ' dates use an invariant "MMM dd, yyyy" format, so month names do not follow
                    ' the UI culture.
                    Dim startDateValue As String = If(oTask.StartDate = Date.MinValue OrElse oTask.StartDate = Nothing OrElse oTask.StartDate.Year <= 1900, "-", oTask.StartDate.ToString("MMM dd, yyyy", CultureInfo.InvariantCulture))
                    Dim finishDateValue As String = If(oTask.FinishDate = Date.MinValue OrElse oTask.FinishDate = Nothing OrElse oTask.FinishDate.Year <= 1900, "-", oTask.FinishDate.ToString("MMM dd, yyyy", CultureInfo.InvariantCulture))

                    webTaskBoard.Document.InvokeScript(
                        "appendlisttask",
                        New String() {CStr(oTask.ServerTaskID), oTask.TaskName, preTaskStatus, assigneeDisplay, displayProjectName, CStr(oTask.PercentageComplete),
                                      statusColor, CStr(oTask.RemoteServerID), priorityValue, startDateValue, finishDateValue, oTask.Source, isNewTask.ToString(), assigneePhoto})
                    If IsListView Then
                        _lastDate = oTask.ModifiedDate
                        Continue For
                    End If
                End If

                ' The page is asked whether a card with this server ID and remote server already
                ' exists, which chooses between edit and append below.
                isTaskExists = CBool(webTaskBoard.Document.InvokeScript("checktaskboardexists", New String() {CStr(oTask.ServerTaskID), CStr(oTask.RemoteServerID)}))

                dueStatus = GetTaskDueStatus(preTaskStatus, oTask.CreatedDate, oTask.StartDate, oTask.FinishDate, oTask.ModifiedDate, due, oTask.Source, defaultOpenStatusName, defaultClosedStatusName, oTask.IsClosed, Not String.IsNullOrEmpty(oTask.Repeat))

                If oTask.Source = "mt" Then
                    oTask.TaskPriority = 3
                End If

                ' For an existing card, the old column is decremented before the new one is
                ' incremented, so a card staying in Today nets zero (Today -1, then +1).
                ' addTaskCountValue holds the due text at 0, the column at 1 and the CSS class at
                ' 2.
                If isTaskExists Then
                    dueStatusReturnValue = CStr(webTaskBoard.Document.InvokeScript("getprevtaskstatusdue", New String() {CStr(oTask.ServerTaskID), CStr(oTask.RemoteServerID)}))

                    If Not String.IsNullOrEmpty(dueStatusReturnValue) Then
                        RemoveTaskCount(dueStatusReturnValue)

                    End If

                    If Not String.IsNullOrEmpty(dueStatus) Then
                        addTaskCountValue = dueStatus.Split("|"c)
                        AddTaskCount(addTaskCountValue(1))

                        webTaskBoard.Document.InvokeScript("edittaskboard", New String() {CStr(oTask.ServerTaskID), oTask.TaskName, addTaskCountValue(1), addTaskCountValue(0), preTaskStatus, CStr(oTask.TaskPriority), oTask.Source, CStr(oTask.RemoteServerID), addTaskCountValue(2)})
                        _lastDate = oTask.ModifiedDate
                    Else
                        ' With no due result, an open card is moved to Later in due-date view; in
                        ' status view the card is left as it is.
                        If IsDueDateView AndAlso oTask.IsClosed = False Then
                            AddTaskCount("Later")

                            webTaskBoard.Document.InvokeScript("edittaskboard", New String() {CStr(oTask.ServerTaskID), oTask.TaskName, "Later", "", preTaskStatus, CStr(oTask.TaskPriority), oTask.Source, CStr(oTask.RemoteServerID), ""})
                            _lastDate = oTask.ModifiedDate
                        End If
                    End If
                Else
                    ' A new card is counted, and its task ID becomes its column's cursor for
                    ' LoadMoreTask.
                    If Not String.IsNullOrEmpty(dueStatus) Then
                        addTaskCountValue = dueStatus.Split("|"c)
                        AddTaskCount(addTaskCountValue(1))
                        AddLastTaskID(addTaskCountValue(1), oTask.TaskID)

                        webTaskBoard.Document.InvokeScript("appendtaskboard", New String() {CStr(oTask.ServerTaskID), oTask.TaskName, addTaskCountValue(1), addTaskCountValue(0), preTaskStatus, CStr(oTask.TaskPriority), oTask.Source, CStr(isNewTask), CStr(oTask.RemoteServerID), addTaskCountValue(2)})
                        _lastDate = oTask.ModifiedDate
                    Else
                        ' Tasks with no due result go to Later in due-date view or to Open in
                        ' status view; closed ones are not shown.
                        If Not oTask.IsClosed Then
                            Dim assignedStatus As String

                            If IsDueDateView Then
                                assignedStatus = "Later"
                            Else
                                assignedStatus = "Open"
                            End If

                            AddTaskCount(assignedStatus)
                            AddLastTaskID(assignedStatus, oTask.TaskID)

                            webTaskBoard.Document.InvokeScript("appendtaskboard", New String() {CStr(oTask.ServerTaskID), oTask.TaskName, assignedStatus, "", preTaskStatus, CStr(oTask.TaskPriority), oTask.Source, CStr(isNewTask), CStr(oTask.RemoteServerID), ""})
                            _lastDate = oTask.ModifiedDate
                        End If
                    End If
                End If
            Next

            ' Header counts are refreshed once after the whole batch. tabname and showmore limit
            ' the refresh to one column when paging.
            ChangeTaskCount(tabname, showmore)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        Try
            SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Case v with v True makes this Select an If on IsDueDateView: it covers either the four fixed
    ''' date columns or each name in _taskStatus.
    ''' </summary>
    Private Sub HideMessageLoader()
        Dim v As Boolean = True
        Try
            Select Case IsDueDateView
                Case v
                    For Each item As String In Split("OverDue,Today,Tomorrow,Later", ",")
                        webTaskBoard.Document.InvokeScript("hideprevmsgloader", New String() {item})
                    Next
                Case Else
                    For Each item As String In Split(_taskStatus, ",")
                        webTaskBoard.Document.InvokeScript("hideprevmsgloader", New String() {item})
                    Next
            End Select

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets column headers from database totals and decides each column's loader by comparing those
    ''' totals with the local count. With showmore only tabname is refreshed; otherwise every column
    ''' of the view is. The search mode is derived from the view the same way the loaders derive it,
    ''' so the totals match what the pages query.
    ''' </summary>
    Private Sub ChangeTaskCount(Optional ByVal tabname As String = "", Optional ByVal showmore As Boolean = False)
        Dim v As Boolean = True

        Try
            Dim objProjectTask As New OTProjectTask()
            Dim dueDateCount As TaskDueDateCountArgs
            Dim statusTasksCount As New Dictionary(Of String, Integer)
            Dim tasksCount As Integer
            Dim assigneeId As Long = ModCommon.UserID(TaskKey)
            Dim chatroomkey As String = UserServices.GetChatRoomKey(TaskKey)
            Dim isDueDate As Boolean = IsDueDateView
            Dim searchVal As String = _searchVal

            If isDueDate Then
                searchVal = "EXCEPT_CLOSED_TASKS"
            Else
                searchVal = "STATUS_TASKS"
            End If

            If showmore Then
                Select Case IsDueDateView
                    Case v
                        dueDateCount = objProjectTask.GetTaskDueDateCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID(), _assignee, TaskMode, TaskKey, _includeClosedTasks, _isShowingHoldTasks, _includeholdClosedTasks, chatroomkey, "", assigneeId, searchVal, False)
                        ' A tabname missing from the local counts yields the default pair with a
                        ' Nothing key. That key matches no case, so tasksCount stays 0 and
                        ' loadnotasks is sent.
                        Dim item As KeyValuePair(Of String, Integer) = _taskStatusCount.ToList().Where(Function(s) s.Key = tabname).FirstOrDefault()

                        Select Case item.Key
                            Case "OverDue"
                                tasksCount = dueDateCount.OverDueCount
                            Case "Later"
                                tasksCount = dueDateCount.LaterCount
                            Case "Today"
                                tasksCount = dueDateCount.TodayCount
                            Case "Tomorrow"
                                tasksCount = dueDateCount.TomorrowCount
                        End Select

                        If tasksCount > 0 Then
                            ShowTaskLoader(tasksCount, GetTaskStatusCount(item.Key), item.Key)
                            webTaskBoard.Document.InvokeScript("changetaskcount", New String() {CStr(tasksCount), item.Key})
                        Else
                            webTaskBoard.Document.InvokeScript("loadnotasks", New String() {item.Key})
                        End If
                    Case Else
                        statusTasksCount = objProjectTask.GetTaskStatusCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID(), _assignee, TaskMode, TaskKey, _includeClosedTasks, _isShowingHoldTasks, _includeholdClosedTasks, chatroomkey, "", assigneeId, searchVal, False)
                        ' The indexer throws when the database reports no entry for tabname, and
                        ' the catch logs it.
                        tasksCount = statusTasksCount(tabname)

                        If tasksCount > 0 Then
                            AddDefaultStatus(tabname)
                            ShowTaskLoader(tasksCount, GetTaskStatusCount(tabname), tabname)
                            webTaskBoard.Document.InvokeScript("changetaskcount", New String() {CStr(tasksCount), tabname})
                        Else
                            webTaskBoard.Document.InvokeScript("loadnotasks", New String() {tabname})
                        End If
                End Select
            Else
                Select Case IsDueDateView
                    Case v
                        dueDateCount = objProjectTask.GetTaskDueDateCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID(), _assignee, TaskMode, TaskKey, _includeClosedTasks, _isShowingHoldTasks, _includeholdClosedTasks, chatroomkey, "", assigneeId, searchVal, False)
                        ' Only the four date columns are refreshed here; Open, Hold, Closed and
                        ' any other keys are skipped by Continue For.
                        For Each item As String In _taskStatusCount.Keys
                            Select Case item
                                Case "OverDue"
                                    tasksCount = dueDateCount.OverDueCount
                                Case "Later"
                                    tasksCount = dueDateCount.LaterCount
                                Case "Today"
                                    tasksCount = dueDateCount.TodayCount
                                Case "Tomorrow"
                                    tasksCount = dueDateCount.TomorrowCount
                                Case Else
                                    Continue For
                            End Select

                            If tasksCount > 0 Then
                                ShowTaskLoader(tasksCount, GetTaskStatusCount(item), item)
                                webTaskBoard.Document.InvokeScript("changetaskcount", New String() {CStr(tasksCount), item})
                            Else
                                webTaskBoard.Document.InvokeScript("loadnotasks", New String() {item})
                            End If
                        Next
                    Case Else
                        statusTasksCount = objProjectTask.GetTaskStatusCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID(), _assignee, TaskMode, TaskKey, _includeClosedTasks, _isShowingHoldTasks, _includeholdClosedTasks, chatroomkey, "", assigneeId, searchVal, False)
                        Dim status As String
                        ' Iterates the statuses the database reports, seeding a local entry first
                        ' so that GetTaskStatusCount does not throw for a column with no cards
                        ' loaded yet.
                        For Each item As String In statusTasksCount.Keys
                            status = item
                            tasksCount = statusTasksCount(item)

                            If tasksCount > 0 Then
                                AddDefaultStatus(status)
                                ShowTaskLoader(tasksCount, GetTaskStatusCount(status), status)
                                webTaskBoard.Document.InvokeScript("changetaskcount", New String() {CStr(tasksCount), status})
                            Else
                                webTaskBoard.Document.InvokeScript("loadnotasks", New String() {status})
                            End If
                        Next
                End Select

                Application.DoEvents()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the task's due status.
    ''' </summary>
    ''' <param name="createdDate">Created date.</param>
    ''' <param name="taskStart">Task start date.</param>
    ''' <param name="taskFinish">Task finish date.</param>
    ''' <param name="due">Due. If the task finish date is passed, the due will be "1"</param>
    ''' <returns>Due status.</returns>
    ''' <remarks></remarks>
    Public Function GetTaskDueStatusOld(ByVal tStatus As String, ByVal createdDate As Date, ByVal taskStart As Date, ByVal taskFinish As Date, Optional ByRef due As Short = 0, Optional ByVal source As String = "", _
                                        Optional ByVal openStatusName As String = "", Optional ByVal closedStatusName As String = "", Optional ByVal isClosed As Boolean = False, Optional ByVal isRepeat As Boolean = False) As String
        Try
            Dim isMeeting As Boolean = source = "mt"

            Dim dueStatus As String = String.Empty
            Dim overDueCount As Short
            Dim taskStatus As String = String.Empty
            Dim overDueMinutes As Short
            Dim calClass As String = "due"

            ' An empty finish takes the start date. With neither date, both take the created day,
            ' so every task has a date to judge.
            If taskFinish.Year <= 1900 AndAlso taskStart.Year > 1900 Then
                taskFinish = taskStart
            End If

            If taskStart.Year <= 1900 AndAlso taskFinish.Year <= 1900 Then
                taskStart = createdDate.Date
                taskFinish = taskStart
            End If

            ' The start date decides first: today gives Today, tomorrow gives Tomorrow, and two or
            ' more days ahead gives Later with the start date. A start in the past leaves
            ' dueStatus empty, so the finish date decides below.
            If taskStart.Year > 1900 Then
                overDueCount = CShort(DateAndTime.DateDiff(DateInterval.Day, Now.Date, taskStart.Date))

                Select Case overDueCount
                    Case 0
                        ' Today gets the start time in its text only while the start is still
                        ' ahead. Otherwise the text stays empty, so the finish block below also
                        ' runs.
                        If CShort(DateAndTime.DateDiff(DateInterval.Minute, DateAndTime.Now, taskStart)) > 0 Then
                            taskStatus = "Today"
                            dueStatus = String.Format(ModCommon.ChangeLanguageForText("Today") + " {0}", taskStart.ToString("hh:mm tt", CultureInfo.InvariantCulture))
                        Else
                            taskStatus = "Today"
                        End If
                    Case 1
                        calClass = "tomorrow"
                        taskStatus = "Tomorrow"
                        dueStatus = ModCommon.ChangeLanguageForText("Starts: Tomorrow")
                    Case Is > 1
                        calClass = "later"
                        taskStatus = "Later"
                        dueStatus = String.Format("{0}: {1}", ModCommon.ChangeLanguageForText("Starts"), taskStart.ToString("MMM dd, yyyy", CultureInfo.InvariantCulture))
                End Select
            End If

            If String.IsNullOrEmpty(dueStatus) AndAlso taskFinish.Year > 1900 Then
                overDueCount = CShort(DateAndTime.DateDiff(DateInterval.Day, Now.Date, taskFinish.Date))

                Select Case overDueCount
                    Case 0 'Today
                        ' A finish with a time of day can be overdue within today. Under 60
                        ' minutes late shows minutes, with 0 shown as "Now"; otherwise whole hours
                        ' are shown. With a finish at 09:00 and now 11:30, that is 150 minutes,
                        ' and DateDiff in hours counts 2 boundaries, giving "Overdue: 2 hours".
                        If taskFinish.Hour > 0 OrElse taskFinish.Minute > 0 Then 'Due time
                            If taskFinish < Now Then 'Overdue
                                overDueMinutes = CShort(DateAndTime.DateDiff(DateInterval.Minute, taskFinish, DateAndTime.Now()))
                                calClass = "overdue"
                                taskStatus = "OverDue"

                                If overDueMinutes < 60 Then
                                    If overDueMinutes = 0 Then
                                        dueStatus = String.Format("{0}: Now", ModCommon.ChangeLanguageForText("Overdue"))
                                    Else
                                        dueStatus = String.Format("{0}: {1} {2}", ModCommon.ChangeLanguageForText("Overdue"), overDueMinutes, ModCommon.ChangeLanguageForText(IIf(overDueMinutes = 1, "minute", "minutes")))

                                    End If
                                Else
                                    overDueMinutes = CShort(DateAndTime.DateDiff(DateInterval.Hour, taskFinish, Now))
                                    dueStatus = String.Format(ModCommon.ChangeLanguageForText("Overdue") + ": {0} " + ModCommon.ChangeLanguageForText(IIf(overDueMinutes = 1, "hour", "hours")), overDueMinutes)

                                End If
                            Else
                                taskStatus = "Today"
                                dueStatus = String.Format("{0} {1}", ModCommon.ChangeLanguageForText("Due: Today"), taskFinish.ToString("hh:mm tt", CultureInfo.InvariantCulture))
                            End If
                        Else
                            'No due time
                            taskStatus = "Today"
                            dueStatus = ModCommon.ChangeLanguageForText("Due: Today")
                        End If
                    Case 1
                        taskStatus = "Tomorrow"
                        dueStatus = ModCommon.ChangeLanguageForText("Due: Tomorrow")
                    Case Is > 1
                        taskStatus = "Later"
                        dueStatus = String.Format(ModCommon.ChangeLanguageForText("Due") + ": {0}", taskFinish.ToString("MMM dd, yyyy", CultureInfo.InvariantCulture))
                    ' A finish on a past day sends repeating meetings to Later (due-date view) or
                    ' to the open status rather than OverDue. due is set to 1, and the text counts
                    ' days, so -3 gives "Overdue: 3 days".
                    Case Is < 0
                        If isMeeting AndAlso isRepeat Then
                            If IsDueDateView Then
                                taskStatus = "Later"
                            Else
                                taskStatus = openStatusName
                            End If
                        Else
                            taskStatus = "OverDue"
                            calClass = "overdue"
                        End If

                        due = 1

                        If overDueCount = -1 Then
                            dueStatus = String.Format(ModCommon.ChangeLanguageForText("Overdue") + ": {0} " + ModCommon.ChangeLanguageForText("day"), overDueCount * -1)
                        Else
                            dueStatus = String.Format(ModCommon.ChangeLanguageForText("Overdue") + ": {0} " + ModCommon.ChangeLanguageForText("days"), overDueCount * -1)
                        End If
                End Select
            End If

            ' In status view, non-meetings take their own status. Meetings map to the open or
            ' closed name, and overdue meetings get no column.
            If Not IsDueDateView Then
                If isMeeting Then
                    If taskStatus <> "OverDue" Then
                        If isClosed Then
                            taskStatus = closedStatusName
                        Else
                            taskStatus = openStatusName
                        End If
                    Else
                        taskStatus = String.Empty
                    End If
                Else
                    taskStatus = tStatus
                End If
            End If

            If isMeeting Then
                dueStatus = String.Empty
            End If

            ' The class gets a "-text" suffix, so "overdue" becomes "overdue-text". An empty
            ' status returns "".
            If Not String.IsNullOrEmpty(taskStatus) Then
                calClass = String.Format("{0}-text", calClass)

                Return String.Format("{0}|{1}|{2}", dueStatus, taskStatus, calClass)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return String.Empty
    End Function

    Public Function GetTaskDueStatus(ByVal tStatus As String, ByVal createdDate As Date, ByVal taskStart As Date, ByVal taskFinish As Date, ByVal modifiedDate As Date, Optional ByRef due As Short = 0, Optional ByVal source As String = "", _
                                        Optional ByVal openStatusName As String = "", Optional ByVal closedStatusName As String = "", Optional ByVal isClosed As Boolean = False, Optional ByVal isRepeat As Boolean = False) As String
        ' Returns "due text|column|CSS class", or "" when no column applies. Branches are checked
        ' in order (closed, overdue, not yet started, in progress, by finish day, started with no
        ' finish), and the first match wins, so a closed task never shows as overdue. It reads
        ' IsDueDateView, so the same task can yield different columns in different views.
        Try
            Dim isMeeting As Boolean = (source = "mt")
            Dim nowDateTime = Now

            Dim nowDate = nowDateTime.Date
            Dim defaultDateUsed As Boolean

            ' With neither date, the created day stands in as a date-only finish, and
            ' defaultDateUsed later blanks the "Due: Today" text. A task created 4 days ago with
            ' no dates shows "Overdue: 4 days".
            If taskStart.Year <= 1900 AndAlso taskFinish.Year <= 1900 Then
                taskFinish = createdDate.Date
                defaultDateUsed = True
            End If

            Dim hasStartDate As Boolean = taskStart.Year > 1900
            Dim hasFinishDate As Boolean = taskFinish.Year > 1900
            ' A finish at exactly midnight counts as date-only.
            Dim hasDueTime As Boolean = hasFinishDate AndAlso taskFinish.TimeOfDay > TimeSpan.Zero

            Dim dueStatus As String = String.Empty
            Dim calClass As String = String.Empty
            Dim taskStatus As String = String.Empty

            If isClosed Then
                taskStatus = "Closed"
                calClass = "closed-text"

                ' Days since the last modification stand in for the closing day: 0 gives "Closed:
                ' Today" and 2 gives "Closed: 2 days ago".
                Dim closDiff As Integer = CInt(DateAndTime.DateDiff(DateInterval.Day, modifiedDate.Date, nowDate))

                If closDiff = 0 Then
                    dueStatus = ModCommon.ChangeLanguageForText("Closed: Today")
                Else
                    dueStatus = String.Format("{0}: {1} {2}", ModCommon.ChangeLanguageForText("Closed"), closDiff, ModCommon.ChangeLanguageForText(If(closDiff = 1, "day ago", "days ago")))
                End If
            ElseIf hasFinishDate AndAlso ((hasDueTime AndAlso nowDateTime > taskFinish) OrElse (Not hasDueTime AndAlso nowDate > taskFinish.Date)) Then
                ' With a due time, a task is overdue once now passes that time; a date-only task
                ' is overdue only from the next day, so a date-only task due today stays in Today.
                ' With a due time of 14:00 and now 14:45, lateDays is 0 and lateMinutes is 45,
                ' giving "Overdue: 45 minutes".
                due = 1
                taskStatus = "OverDue"
                calClass = "overdue-text"

                Dim lateDays As Integer = CInt(DateAndTime.DateDiff(DateInterval.Day, taskFinish.Date, nowDate))

                If lateDays = 0 Then
                    Dim lateMinutes As Integer = CInt(DateAndTime.DateDiff(DateInterval.Minute, taskFinish, nowDateTime))
                    If lateMinutes < 60 Then
                        dueStatus = String.Format("{0}: {1} {2}", ModCommon.ChangeLanguageForText("Overdue"), lateMinutes, ModCommon.ChangeLanguageForText(If(lateMinutes = 1, "minute", "minutes")))
                    Else
                        ' DateDiff counts hour boundaries, so 14:00 to 16:20 gives 2, shown as
                        ' "Overdue: 2 hours".
                        Dim lateHours As Integer = CInt(DateAndTime.DateDiff(DateInterval.Hour, taskFinish, nowDateTime))
                        dueStatus = String.Format("{0}: {1} {2}", ModCommon.ChangeLanguageForText("Overdue"), lateHours, ModCommon.ChangeLanguageForText(If(lateHours = 1, "hour", "hours")))
                    End If
                Else
                    dueStatus = String.Format("{0}: {1} {2}", ModCommon.ChangeLanguageForText("Overdue"), lateDays, ModCommon.ChangeLanguageForText(If(lateDays = 1, "day", "days")))
                End If
            ElseIf hasStartDate AndAlso nowDate < taskStart.Date Then
                ' A future start gives Tomorrow when it is one day ahead and Later otherwise. This
                ' check comes before the finish-date checks, so a future start outranks a near
                ' finish.
                Dim diff As Integer = CInt(DateAndTime.DateDiff(DateInterval.Day, nowDate, taskStart.Date))

                If diff = 1 Then
                    taskStatus = "Tomorrow"
                    calClass = "tomorrow-text"
                    dueStatus = ModCommon.ChangeLanguageForText("Starts: Tomorrow")
                Else
                    taskStatus = "Later"
                    calClass = "later-text"
                    dueStatus = String.Format("{0}: {1:MMM dd, yyyy}", ModCommon.ChangeLanguageForText("Starts"), taskStart)
                End If
            ElseIf hasStartDate AndAlso hasFinishDate AndAlso nowDate >= taskStart.Date AndAlso nowDate < taskFinish.Date Then
                ' From the start day up to the day before the finish day, the task sits in Today.
                ' Its text says Tomorrow when the finish is the next day, otherwise it gives the
                ' finish date.
                taskStatus = "Today"
                calClass = "today-text"

                If DateAndTime.DateDiff(DateInterval.Day, nowDate, taskFinish.Date) = 1 Then
                    dueStatus = ModCommon.ChangeLanguageForText("Due: Tomorrow")
                Else
                    dueStatus = String.Format("{0}: {1:MMM dd, yyyy}", ModCommon.ChangeLanguageForText("Due"), taskFinish)
                End If
            ElseIf hasFinishDate Then
                ' Reached for a finish today or later with no start, or with a start that has
                ' passed and a finish today. dueDiff 0 gives Today, 1 gives Tomorrow, and a finish
                ' 3 days ahead gives Later with "Due:" and the date.
                Dim dueDiff As Integer = CInt(DateAndTime.DateDiff(DateInterval.Day, nowDate, taskFinish.Date))

                If dueDiff = 0 Then
                    taskStatus = "Today"
                    calClass = "today-text"

                    If hasDueTime Then
                        dueStatus = String.Format("{0} {1:hh:mm tt}", ModCommon.ChangeLanguageForText("Due: Today"), taskFinish)
                    Else
                        dueStatus = ModCommon.ChangeLanguageForText("Due: Today")
                    End If

                    If defaultDateUsed Then
                        dueStatus = String.Empty
                    End If
                ElseIf dueDiff = 1 Then
                    taskStatus = "Tomorrow"
                    calClass = "tomorrow-text"

                    dueStatus = ModCommon.ChangeLanguageForText("Due: Tomorrow")
                Else
                    taskStatus = "Later"
                    calClass = "later-text"
                    dueStatus = String.Format("{0}: {1:MMM dd, yyyy}", ModCommon.ChangeLanguageForText("Due"), taskFinish)
                End If
            ElseIf hasStartDate AndAlso nowDate >= taskStart.Date Then
                ' A start with no finish, reached on or after the start day. On the start day it
                ' shows "Started: Today" in Today; after that it moves to OverDue, so 3 days later
                ' it reads "Started: 3 days ago" with overdue-text.
                taskStatus = "Today"
                calClass = "overdue-text"

                Dim startedDiff As Integer = CInt(DateAndTime.DateDiff(DateInterval.Day, taskStart.Date, nowDate))

                If startedDiff = 0 Then
                    calClass = "today-text"
                    dueStatus = ModCommon.ChangeLanguageForText("Started: Today")
                Else
                    taskStatus = "OverDue"
                    dueStatus = String.Format("{0}: {1} {2}", ModCommon.ChangeLanguageForText("Started"), startedDiff, ModCommon.ChangeLanguageForText(If(startedDiff = 1, "day ago", "days ago")))
                End If
            Else
                ' Reached only when the created date is also 1900 or earlier, leaving no usable
                ' date.
                Return String.Empty
            End If

            ' Status view replaces the date column with a status name; the due text is kept for
            ' display.
            If Not IsDueDateView Then
                If isMeeting Then
                    If taskStatus <> "OverDue" Then
                        If isClosed Then
                            taskStatus = closedStatusName
                        Else
                            taskStatus = openStatusName
                        End If
                    Else
                        taskStatus = String.Empty
                    End If
                Else
                    taskStatus = tStatus
                End If
            End If

            ' Meetings never show due text, only a column.
            If isMeeting Then
                dueStatus = String.Empty
            End If

            If Not String.IsNullOrEmpty(taskStatus) Then
                Return String.Format("{0}|{1}|{2}", dueStatus, taskStatus, calClass)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' Reloads only when the key differs from the last loaded one, so a mode change with the same
    ''' key does not reload. isFromList skips the event and leaves the task-board view flag alone.
    ''' </summary>
    Public Sub SetProjectModeAndKey(ByVal pMode As String, ByVal pKey As String, Optional ByVal isFromList As Boolean = False)
        Try
            TaskMode = pMode
            TaskKey = pKey

            If Not pKey.Equals(_prevPKey) Then
                If IsListView Then
                    LoadListTask()
                Else
                    LoadTask()
                End If

                _prevPKey = pKey
            End If

            If Not isFromList Then
                RaiseEvent SetChatroomValue(pMode, pKey)

                ModCommon.PLUGIN_HOST.SetTaskBoardView(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a layout with button tabs and a visible select, filled with the same counts and chat
    ''' rooms as GetTaskBoardMainNewHtml.
    ''' </summary>
    Private Function GetTaskBoardMainHtml() As String
        Try
            Dim addHtml As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add_22, "add_22.png")
            Dim optionVertical As String = HtmlHelper.EmbedImageToSourcePath(ModCommon.GetResourceImage("dot_vertical_b", "dot_vertical_g"), ModCommon.GetTemplateValue("dot_vertical_b.png", "dot_vertical_g.png"))
            HtmlHelper.EmbedImageToSourcePath(ModCommon.GetResourceImage("load_20", "load_20_2"), ModCommon.GetTemplateValue("load_20.gif", "load_20_2.gif"))
            HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_back3, "arrow_back3.png")
            Dim sBuilder As New StringBuilder()
            Dim chatRooms As List(Of ChatRoomInfo) = UserServices.GetChatRooms()
            chatRooms = chatRooms.OrderBy(Function(c) c.ChatRoomName).ToList()
            Dim chatroom_selected_menu_key As String = ""
            Dim chatroom_selected_menu_name As String = ""

            Dim taskcounts As List(Of OTTaskCountArgs) = New OTProjectTask().GetProjectTaskCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID(), True, True)

            ' The two count variables hold label suffixes, not keys. A count of 7 for "M" makes "
            ' (7)", so the option reads "My (7)"; a zero count leaves no suffix.
            For Each counts As OTTaskCountArgs In taskcounts

                Select Case counts.Type
                    Case "M"
                        If counts.Count > 0 Then
                            chatroom_selected_menu_key = String.Format(" ({0})", counts.Count)
                        End If
                    Case "A"
                        If counts.Count > 0 Then
                            chatroom_selected_menu_name = String.Format(" ({0})", counts.Count)
                        End If
                End Select
            Next
            With sBuilder
                .Append("<div class='rightcontainer'>")
                .Append("<div class='page-header-bar'>")
                .AppendFormat("<span class='title'>{0}</span>", ModCommon.ChangeLanguageForText("Tasks"))
                .Append("<div class='pull-left'>")

                .Append("<div class='btn-group btn-toggle' style='margin: 9px'>")


                .AppendFormat("<button id='duedate' class='btn btn-sm btn-primary active' onclick='duedatetask(""{1}"")' >{0}</button>", ModCommon.ChangeLanguageForText("Due Date"), _taskStatus)
                .AppendFormat("<button id ='statustask' class='btn btn-sm btn-Default' onclick='statustask(""{1}"")'>{0}</button>", ModCommon.ChangeLanguageForText("Status"), _taskStatus)
                .AppendFormat("<button id ='gridtask' class='btn btn-sm btn-Default' onclick='gridtask(""{1}"")'>{0}</button>", ModCommon.ChangeLanguageForText("Grid"), _taskStatus)

                .Append("</div>")
                .Append("</div>")

                .Append("<div class='control-box noborder' onclick=""focustocontrol('cbochatroom')"">")
                .Append("<select tabindex='1' class='form-control action-select dropdown' id='cbochatroom' onchange='selectchatroom(this)'>")
                .AppendFormat("<option value='{0}'>{2}{1}</option>", "M", chatroom_selected_menu_key, ModCommon.ChangeLanguageForText("My"))
                .AppendFormat("<option value='{0}'>{2}{1}</option>", "A", chatroom_selected_menu_name, ModCommon.ChangeLanguageForText("All"))

                ' Rooms are sorted by name, and both key and name are HTML-encoded into the
                ' option.
                For Each chatRoom As ChatRoomInfo In chatRooms
                    .AppendFormat("<option value='{0}'>{1}</option>", CStr(BELREDOR.Common.Func.HttpHtmlEncode(chatRoom.ChatRoomKey)), CStr(BELREDOR.Common.Func.HttpHtmlEncode(chatRoom.ChatRoomName)))
                Next

                .Append("</select>")
                .Append("</div>")
                .Append("<div id='bottom-settings' class='left-bottom'>")
                .Append("<div class='left-bottom-add'>")
                .AppendFormat("<img src='{0}' onclick='window.external.OpenNewTask();' title='{1}' />", addHtml, ModCommon.ChangeLanguageForText("New Event"))
                .Append("</div>")
                .Append("</div>")
                .Append("<div id='mytasks-container' class='container-fluid np fw fh dib'>")
                .Append("<div id='body-container' class='mytaskGroup p-10'>")
                .Append("<div id='list-container' class='list row row-eq-height' style='height:  580px'>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("</div>")
                .Append("<div id ='sync-status'></div>")
                .Append("<div class='separate-window'>")
                .AppendFormat("<button id='btnshownewwindow' type='button' class='fc-sepwin-button fc-button fc-state-Default fc-corner-left fc-corner-right' onmouseover='addhoverclass(this, 1)' onmouseout='addhoverclass(this, 0)' onclick='showinnewwindow(this);'  title='{0}' ></button>", ModCommon.ChangeLanguageForText("Show in new window"))
                .Append("</div>")

                .Append("<div class='more-settings'>")
                .AppendFormat("<img src='{0}' title='{1}' onmouseover='changeverticaldot(this);' onmouseout='changeverticaldot(this);' onclick='window.external.ShowMoreSettings();' />", optionVertical, ModCommon.ChangeLanguageForText("More"))
                .Append("</div>")
            End With

            Return sBuilder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the header with three tabs, a page-drawn chat room combo backed by a hidden select,
    ''' header buttons, and empty containers for the list and the board. It also rebuilds
    ''' _chatRoomKeys and _chatRoomNames, so it must run before LoadChatRoomComboBox or
    ''' ChangeSelectChatRoom index into them.
    ''' </summary>
    Private Function GetTaskBoardMainNewHtml() As String
        Try
            HtmlHelper.EmbedImageToSourcePath(My.Resources.add_22, "add_22.png")
            Dim optionVertical As String = HtmlHelper.EmbedImageToSourcePath(ModCommon.GetResourceImage("dot_vertical_b", "dot_vertical_g"), ModCommon.GetTemplateValue("dot_vertical_b.png", "dot_vertical_g.png"))
            HtmlHelper.EmbedImageToSourcePath(ModCommon.GetResourceImage("load_20", "load_20_2"), ModCommon.GetTemplateValue("load_20.gif", "load_20_2.gif"))

            Dim sBuilder As New StringBuilder()
            Dim chatRooms As List(Of ChatRoomInfo) = UserServices.GetChatRooms()
            chatRooms = chatRooms.OrderBy(Function(c) c.ChatRoomName).ToList()
            Dim chatroom_selected_menu_key As String = ""
            Dim chatroom_selected_menu_name As String = ""

            Dim taskcounts As List(Of OTTaskCountArgs) = New OTProjectTask().GetProjectTaskCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID(), True, False)

            For Each counts As OTTaskCountArgs In taskcounts

                Select Case counts.Type
                    Case "M"
                        If counts.Count > 0 Then
                            chatroom_selected_menu_key = String.Format(" ({0})", counts.Count)
                        End If
                    Case "A"
                        If counts.Count > 0 Then
                            chatroom_selected_menu_name = String.Format(" ({0})", counts.Count)
                        End If
                End Select
            Next

            With sBuilder
                .Append("<div class='header'>")
                .Append("<div class='header-left'>")
                .AppendFormat("<span class='header-title'>{0}</span>", ModCommon.ChangeLanguageForText("Tasks"))

                .Append("<div class='tabs'>")
                ' The status list sits inside a double-quoted script string within a single-quoted
                ' attribute, so it goes through ToScriptAttributeArg.
                .AppendFormat("<span id='duedate' class='tab active' onclick='duedatetask(""{1}"")'>{0}</span>", ModCommon.ChangeLanguageForText("Due Date"), ToScriptAttributeArg(_taskStatus))
                .AppendFormat("<span id='statustask' class='tab' onclick='statustask(""{1}"")'>{0}</span>", ModCommon.ChangeLanguageForText("Status"), ToScriptAttributeArg(_taskStatus))
                .AppendFormat("<span id='listtask' class='tab' onclick='listtask(""{1}"")'>{0}</span>", ModCommon.ChangeLanguageForText("List"), ToScriptAttributeArg(_taskStatus))
                .Append("</div>")

                .Append("<div class='header-menu' style='display: inline-block; vertical-align: middle;'>")
                .Append("<div class='combo-wrap' id='chatroom-combo' onclick='toggleChatroomMenu(event)'>")
                .Append("<span class='combo-label' id='chatroom-label'></span>")
                .Append("<span class='combo-chev'></span>")
                .Append("<div class='combo-drop' id='chatroom-drop'></div>")
                .Append("</div>")
                .Append("<select style='display:none' id='cbochatroom' onchange='selectchatroom(this)'>")
                .AppendFormat("<option value='{0}'>{2}{1}</option>", "M", chatroom_selected_menu_key, ModCommon.ChangeLanguageForText("My"))
                .AppendFormat("<option value='{0}'>{2}{1}</option>", "A", chatroom_selected_menu_name, ModCommon.ChangeLanguageForText("All"))

                For Each chatRoom As ChatRoomInfo In chatRooms
                    .AppendFormat("<option value='{0}'>{1}</option>", CStr(BELREDOR.Common.Func.HttpHtmlEncode(chatRoom.ChatRoomKey)), CStr(BELREDOR.Common.Func.HttpHtmlEncode(chatRoom.ChatRoomName)))
                Next

                .Append("</select>")
                ' The lists are rebuilt index-aligned with the select options. The names here are
                ' raw text for the WinForms combo, and the My and All names include the count
                ' suffix.
                _chatRoomKeys.Clear()
                _chatRoomNames.Clear()
                _chatRoomKeys.Add("M")
                _chatRoomNames.Add(ModCommon.ChangeLanguageForText("My") + chatroom_selected_menu_key)
                _chatRoomKeys.Add("A")
                _chatRoomNames.Add(ModCommon.ChangeLanguageForText("All") + chatroom_selected_menu_name)
                For Each chatRoom As ChatRoomInfo In chatRooms
                    _chatRoomKeys.Add(chatRoom.ChatRoomKey)
                    _chatRoomNames.Add(chatRoom.ChatRoomName)
                Next
                .AppendFormat("<button class='add-btn' onclick='window.external.OpenNewTask();' title='{0}'>+</button>", ModCommon.ChangeLanguageForText("New Event"))
                .Append("</div>")
                .Append("</div>")

                .Append("<div class='header-right'>")
                .Append("<div id='sync_status' class='sync-status'></div>")
                .AppendFormat("<button id='btnshownewwindow' class='icon-btn sepwin-btn' title='{0}' onclick='showinnewwindow(this);'></button>", ModCommon.ChangeLanguageForText("Show in new window"))

                ' More
                .Append("<!-- More settings -->")
                .AppendFormat("<img class='icon-btn more-btn' title='{1}' src='{0}' onclick='window.external.ShowMoreSettings();'>", optionVertical, ModCommon.ChangeLanguageForText("More"))
                .Append("</div>")

                .Append("<div class='clear'></div>")
                .Append("</div>") ' header
                .Append("<div id='list-view-container' class='list-view-container'></div>")
                .Append("<!-- ================= BOARD ================= -->")
                .Append("<div class='board' id='board_container'>")
                .Append("</div>")

            End With

            Return sBuilder.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Escapes a value for a double-quoted script string inside a single-quoted HTML attribute.
    ''' </summary>
    Private Function ToScriptAttributeArg(ByVal value As String) As String
        ' Backslashes are doubled first so that the backslashes added by later replacements stay
        ' single. For example, a'b" becomes a\x27b\" as a script string, and the result is then
        ' HTML-encoded for the attribute.
        Dim escaped As String = If(value, "").Replace("\", "\\").Replace("""", "\""").Replace("'", "\x27").Replace("<", "\x3C").Replace(vbCr, "\r").Replace(vbLf, "\n")
        Return CStr(BELREDOR.Common.Func.HttpHtmlEncode(escaped))
    End Function

    Public Sub ShowMoreSettings()
        Try
            ' The menu opens 180 pixels left of the browser's right edge and 35 pixels down.
            mnuSettings.Show(webTaskBoard, New Point(webTaskBoard.Width - 180, 35))
        Catch ex As Exception
            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Base styles go in at index 0 so the theme and status sheets appended later override them.
    ''' The board script is injected into head before AppendStyleSheet calls setbodyclassname. A
    ''' document must already exist, so this runs after BrowserControlDocumentWrite.
    ''' </summary>
    Private Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim browserName As String = wBrowser.Name

            Dim styles As String = TaskBoardHtmlHelper.GetStyles()
            Dim id As IHTMLDocument2 = wBrowser.Document.DomDocument
            Dim ss As IHTMLStyleSheet = id.createStyleSheet("", 0)

            ss.cssText = styles
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim js As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As IHTMLScriptElement = js.DomElement

            element.text = TaskBoardHtmlHelper.GetJS()
            head.AppendChild(js)

            AppendStyleSheet(wBrowser)
            AppendStatusStyleSheet()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so it can run without a board instance. ChangeSelectChatRoom reads back only the key
    ''' and derives the mode from it.
    ''' </summary>
    Public Shared Sub SaveSelectedMenu(ByVal mode As String, ByVal key As String)
        Try
            Dim objOTSettings As New OTSettings()
            Dim args As New List(Of OTSettingArgs)

            args.Add(New OTSettingArgs() With {
                     .Type = "taskboard_selected_menu_mode",
                     .Value = mode
                     })
            args.Add(New OTSettingArgs() With {
                     .Type = "taskboard_selected_menu_key",
                     .Value = key
                     })
            objOTSettings.AddSettings(OTDB, args)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selection and bounds are saved on every close attempt, including one cancelled below. A user
    ''' close with the tray option on and no exit request is turned into a hide.
    ''' </summary>
    Private Sub TaskBoard_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            SaveSelectedMenu(TaskMode, TaskKey)
            SaveWindowSizeLocation()

            If e.CloseReason = CloseReason.UserClosing AndAlso Not _exit AndAlso _isLoadEnabled Then
                ShowTaskBoardTrayIcon(True)
                e.Cancel = True
                Hide()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the global form reference and detaches handlers, so callbacks stop reaching a closed
    ''' form.
    ''' </summary>
    Private Sub TaskBoard_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ModCommon.PLUGIN_HOST.SetTaskBoardView(True)

            TASK_BOARD_FORM = Nothing

            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a task recorded by ShowContextMenu; a non-numeric id leaves taskID at 0. Meetings go
    ''' to the meeting plugin as an "opengroupchat" message, with rsid added only for a remote
    ''' server. Other sources open the group chat directly.
    ''' </summary>
    Private Sub mnuDiscuss_Click(sender As Object, e As EventArgs) Handles mnuDiscuss.Click

        Try
            If String.IsNullOrEmpty(_taskId) Then

                Exit Sub

            End If

            ModCommon.PLUGIN_HOST.SetTaskBoardView(True)
            Dim taskID As Long

            Dim key As String = String.Empty
            key = _source

            Long.TryParse(_taskId, taskID)

            TaskActions.MakeTaskKey(_source, CStr(taskID), "", _remoteServerID)

            If key = "mt" Then
                Dim msg As New BELREDOR.Packet.protocol.client.Message()
                msg.SetAttribute("opengroupchat", 1)
                msg.SetAttribute("taskid", taskID)
                msg.SetAttribute("source", key)
                If _remoteServerID > 0 Then msg.SetAttribute("rsid", _remoteServerID)
                ModCommon.PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)

            Else
                Actions.OpenGroupChat(taskID, key, Nothing, _remoteServerID)

            End If

        Catch ex As Exception

            LogData(ex)

        End Try

    End Sub

    Private Sub mnuNewTask_Click(sender As Object, e As EventArgs) Handles mnuNewTask.Click
        Try
            OpenTask(0, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A positive ID asks the meeting plugin to show the event, flagged as coming from the task
    ''' board. Zero opens a blank task in the calendar, prefilled by mode. "C" and "B" use TaskKey
    ''' as the project and look up its source among "mt" and "le"; "U" sets the assignee from the
    ''' key; other modes prefill nothing.
    ''' </summary>
    Public Sub OpenTask(ByVal serverTaskID As Long, Optional ByVal source As String = "")
        Try
            ModCommon.PLUGIN_HOST.SetTaskBoardView(True)

            If serverTaskID > 0 Then
                Dim msg As New BELREDOR.Packet.protocol.client.Message()
                msg.Id = CStr(serverTaskID)
                msg.SetAttribute("viewevent", 1)
                msg.SetAttribute("source", source)
                msg.SetAttribute("taskboard", "True")
                ModCommon.PLUGIN_HOST.SendMessageToMyPlugin("Meeting", msg)

            Else
                TaskActions.MakeTaskKey(serverTaskID)

                Dim projectKey As String = String.Empty
                Dim assigneeID As Long = 0

                Select Case TaskMode
                    Case "C"
                        projectKey = TaskKey

                        source = New OTProject().GetProjectSource(OTDB, projectKey, {"mt", "le"})

                    Case "B"

                        projectKey = TaskKey
                        source = New OTProject().GetProjectSource(OTDB, projectKey, {"mt", "le"})
                    Case "U"

                        assigneeID = ModCommon.UserID(TaskKey)

                End Select

                Actions.OpenTaskInCalendar(0, source, "", projectKey, assigneeID, "", True, 0)

            End If

        Catch ex As Exception

            LogData(ex)

        End Try

    End Sub

    Private Sub mnuEditTask_Click(sender As Object, e As EventArgs) Handles mnuEditTask.Click

        ' Three arguments with a string ID select the String overload, which stores the target and
        ' calls EditTask.
        OpenTask(_taskId, _source, _remoteServerID)

    End Sub

    ''' <summary>
    ''' Loads the stored task to obtain its group chat key. If the record is not found, nothing
    ''' opens.
    ''' </summary>
    Private Sub EditTask()

        Try
            ModCommon.PLUGIN_HOST.SetTaskBoardView(True)

            If String.IsNullOrEmpty(_taskId) Then

                Exit Sub

            End If

            Dim taskID As Long
            Dim key As String = String.Empty

            key = _source

            Long.TryParse(_taskId, taskID)

            TaskActions.MakeTaskKey(taskID)

            Dim objProjectTask As OTProjectTaskArgs = New OTProjectTask().GetProjectTask(OTDB, taskID, key, _remoteServerID)

            If objProjectTask IsNot Nothing Then
                Actions.OpenTaskInCalendar(taskID, key, ToGroupChatKey(objProjectTask.GroupChatKey), "", 0, "", True, _remoteServerID)

            End If

        Catch ex As Exception

            LogData(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Resolves the room by key and defers to the room overload. On an exception the function
    ''' returns its default False.
    ''' </summary>
    Public Shared Function ValidateAdminOnlyChat(roomKey As String) As Boolean
        Try
            Return ValidateAdminOnlyChat(UserServices.GetChatRoom(roomKey))
        Catch ex As Exception

            LogData(ex)

        End Try
    End Function

    ''' <summary>
    ''' True means the user is blocked: the room is admin-only, the user is not its owner or admin,
    ''' and the user is not a global admin. A Nothing room gives False.
    ''' </summary>
    Public Shared Function ValidateAdminOnlyChat(cRoom As ChatRoomInfo) As Boolean
        Try
            Dim repository As New OMRepository(OM_DB_PATH)

            If cRoom IsNot Nothing AndAlso cRoom.AdminOnlyChat AndAlso Not repository.IsChatRoomOwnerAdminUser(cRoom.ChatRoomKey, UserServices.GetCurrentUserID()) AndAlso Not UserServices.IsAmAdmin() Then
                Return True

            End If

            Return False

        Catch ex As Exception

            LogData(ex)

        End Try
    End Function

    ''' <summary>
    ''' Permission is checked only for local tasks and meetings. AndAlso binds tighter than OrElse,
    ''' so the test reads (ProjectID &gt; 0 AndAlso admin-only block) OrElse no delete right.
    ''' Meetings are sent with source "meeting" and named as meetings in the prompt. An empty or
    ''' non-numeric _taskId makes CLng throw into the catch.
    ''' </summary>
    Private Sub mnuDeleteTask_Click(sender As Object, e As EventArgs) Handles mnuDeleteTask.Click

        Try
            Dim source As String = String.Empty
            source = _source

            Dim eventType As String = "task"
            Dim objProjectTask As OTProjectTaskArgs = New OTProjectTask().GetProjectTask(OTDB, CLng(_taskId), source, _remoteServerID)

            If objProjectTask Is Nothing Then
                Exit Sub

            End If

            If source = "mt" OrElse source = "" Then

                If source = "mt" Then
                    source = "meeting"
                    eventType = "meeting"
                End If

                If objProjectTask.ProjectID > 0 AndAlso ValidateAdminOnlyChat(objProjectTask.ProjectName) OrElse HavePermissionToDelete(objProjectTask.CreatedBy) = False Then
                    MessageBox.Show(ModCommon.ChangeLanguageForText("Sorry! You don't have permission to delete"), BELREDOR.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.OK)
                    Exit Sub

                End If

            End If


            ' ChangeLanguageForText is applied to the already formatted sentence.
            Dim result As DialogResult = MessageBox.Show(ModCommon.ChangeLanguageForText(String.Format("Are you sure to remove this {0}?", eventType)), BELREDOR.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo)

            If result <> DialogResult.Yes Then

                Exit Sub

            End If

            ' The card and counts are updated before the server delete is sent; the card's column
            ' count drops by one.
            If webTaskBoard.Document IsNot Nothing Then
                Dim prevStatus As String = CStr(webTaskBoard.Document.InvokeScript("getprevtaskstatusdue", New String() {_taskId, _remoteServerID.ToString()}))
                If Not String.IsNullOrEmpty(prevStatus) Then
                    RemoveTaskCount(prevStatus)
                End If
                webTaskBoard.Document.InvokeScript("deletetaskboard", New String() {_taskId, _remoteServerID.ToString()})
                ChangeTaskCount()

            End If

            ' ProjectID is passed as the group chat key number, alongside the task's GroupChatKey
            ' text.
            Dim currentGroupChatKey As Long = objProjectTask.ProjectID
            SyncServer.DeleteTask(UserServices.GetCurrentUserID(), _taskId, source, currentGroupChatKey, objProjectTask.GroupChatKey, _remoteServerID)

        Catch ex As Exception

            LogData(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Managers may always edit; other users only as the organizer or the creator.
    ''' </summary>
    Private Function HavePermissionToEdit(ByVal organizer As Long, ByVal createdBy As Long) As Boolean
        Try
            Dim result As Boolean = PLUGIN_HOST.IsAmManager()
            Dim currentUserID As Long = UserServices.GetCurrentUserID()

            If Not result Then
                If organizer = currentUserID OrElse createdBy = currentUserID Then
                    result = True
                End If
            End If

            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Non-positive IDs give "". For the current user, Name is preferred over the display name;
    ''' other users are looked up with GetUser. Returns "" when nothing is found.
    ''' </summary>
    Private Function LookupUserName(ByVal userID As Long) As String
        Try
            If userID <= 0 Then Return ""

            If userID = UserServices.GetCurrentUserID() Then
                Dim current As UserInfo = UserServices.GetCurrentUser()
                If current IsNot Nothing AndAlso Not String.IsNullOrEmpty(current.Name) Then
                    Return current.Name
                End If

                Dim currentDisplay As String = UserServices.GetCurrentUserDisplayName()
                If Not String.IsNullOrEmpty(currentDisplay) Then
                    Return currentDisplay
                End If
            Else
                Dim foundUser As UserInfo = UserServices.GetUser(userID)
                If foundUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(foundUser.Name) Then
                    Return foundUser.Name
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Non-positive IDs give Nothing; the current user comes from GetCurrentUser and anyone else
    ''' from GetUser.
    ''' </summary>
    Private Function LookupUserInfo(ByVal userID As Long) As UserInfo
        Try
            If userID <= 0 Then Return Nothing

            If userID = UserServices.GetCurrentUserID() Then
                Return UserServices.GetCurrentUser()
            End If

            Return UserServices.GetUser(userID)
        Catch ex As Exception
            LogData(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Tries the assignee, then the mapped assignee. That user's photo is used only when the user's
    ''' name matches the shown name (trimmed, case-insensitive) or no name is shown, since the shown
    ''' name may come from the creator, the modifier or a follower. Otherwise the photo is looked up
    ''' by name alone, and "" is returned when there is no name.
    ''' </summary>
    Private Function ResolveAssigneePhotoPath(ByVal t As OTProjectTaskArgs, ByVal displayName As String) As String
        Try
            If t Is Nothing Then Return ""

            Dim assigneeUser As UserInfo = LookupUserInfo(t.AssigneeID)
            If assigneeUser Is Nothing Then
                assigneeUser = LookupUserInfo(t.MapAssigneeID)
            End If

            If assigneeUser IsNot Nothing AndAlso (String.IsNullOrEmpty(displayName) OrElse String.Equals(If(assigneeUser.Name, "").Trim(), displayName.Trim(), StringComparison.OrdinalIgnoreCase)) Then
                Dim userPath As String = UserServices.GetUserPhotoPath(assigneeUser, "")
                If Not String.IsNullOrEmpty(userPath) Then Return userPath
            End If

            Dim displayNameToUse As String = If(String.IsNullOrEmpty(displayName), If(t.AssigneeName, ""), displayName)
            If Not String.IsNullOrEmpty(displayNameToUse) Then
                Return UserServices.GetUserPhotoPath(Nothing, displayNameToUse)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' 解析负责人显示名，依次降级到映射负责人、创建者、修改者和跟随者。
    ''' </summary>
    Private Function ResolveAssigneeDisplayName(ByVal t As OTProjectTaskArgs) As String
        Try
            ' Each fallback is tried only when all earlier ones gave an empty name. A task with no
            ' assignee name, assignee IDs of 0, an empty CreatedByName and CreatedBy 42 resolves
            ' through LookupUserName(42). Returns "" when every step fails.
            If t Is Nothing Then Return ""

            ' 1. 直接的 AssigneeName
            Dim assigneeName As String = If(t.AssigneeName, "")
            If Not String.IsNullOrEmpty(assigneeName) Then Return assigneeName

            ' 2. 负责人 / 映射负责人的用户名
            assigneeName = LookupUserName(t.AssigneeID)
            If Not String.IsNullOrEmpty(assigneeName) Then Return assigneeName
            assigneeName = LookupUserName(t.MapAssigneeID)
            If Not String.IsNullOrEmpty(assigneeName) Then Return assigneeName

            ' 3. 创建者
            If Not String.IsNullOrEmpty(t.CreatedByName) Then Return t.CreatedByName
            assigneeName = LookupUserName(t.CreatedBy)
            If Not String.IsNullOrEmpty(assigneeName) Then Return assigneeName

            ' 4. 修改者
            If Not String.IsNullOrEmpty(t.ModifiedByName) Then Return t.ModifiedByName
            assigneeName = LookupUserName(t.ModifiedBy)
            If Not String.IsNullOrEmpty(assigneeName) Then Return assigneeName

            ' 5. 跟随者
            If t.Followers IsNot Nothing AndAlso t.Followers.Count > 0 Then
                For Each f As OTProjectTaskUserArgs In t.Followers
                    assigneeName = LookupUserName(f.UserID)
                    If Not String.IsNullOrEmpty(assigneeName) Then Return assigneeName
                Next
            End If
        Catch ex As Exception
            LogData(ex)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Only IsAmManagerForAll or being the creator allows deletion; unlike HavePermissionToEdit,
    ''' the organizer is not considered.
    ''' </summary>
    Private Function HavePermissionToDelete(ByVal createdBy As Long) As Boolean
        Try
            Dim result As Boolean = PLUGIN_HOST.IsAmManagerForAll()
            Dim currentUserID As Long = UserServices.GetCurrentUserID()

            If Not result AndAlso createdBy = currentUserID Then
                result = True
            End If

            Return result
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub mnuDuplicateTask_Click(sender As Object, e As EventArgs) Handles mnuDuplicateTask.Click
        Try
            DuplicateTask()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Duplicates through TaskActions, using the event-type code from GetEventType. A non-numeric
    ''' id gives 0.
    ''' </summary>
    Private Sub DuplicateTask()
        Try
            If String.IsNullOrEmpty(_taskId) Then
                Exit Sub

            End If

            Dim taskID As Long
            Dim source As String = _source

            Long.TryParse(_taskId, taskID)

            Dim repository As New OMRepository(OM_DB_PATH)

            TaskActions.DuplicateMeeting(I_SYNC_TASK, OTDB, repository, source, taskID, GetEventType(source), _remoteServerID)

        Catch ex As Exception

            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Acts only on successful responses. On the UI thread it builds a task from the response,
    ''' stores it and its users locally, and appends it as a new card or row. Store failures are
    ''' logged but the card is still shown. Outside list view, a sync of tasks modified in the last
    ''' five minutes follows.
    ''' </summary>
    Private Sub OnAddResponse(ByVal success As Boolean, ByVal pTaskArg As PostTaskArg, ByVal errorMessage As String)

        Try
            If success AndAlso pTaskArg IsNot Nothing Then
                Dim source As String = If(pTaskArg.source, "")

                BeginInvoke(New MethodInvoker(Sub()
                                                  Dim newTasks As List(Of OTProjectTaskArgs) = Nothing

                                                  If pTaskArg.taskid > 0 Then
                                                      Dim newTask As New OTProjectTaskArgs()
                                                      newTask.ServerTaskID = pTaskArg.taskid
                                                      newTask.TaskName = If(pTaskArg.taskname, "")
                                                      newTask.Description = If(pTaskArg.description, "")
                                                      newTask.TaskStatusID = pTaskArg.taskstatusid
                                                      newTask.AssigneeID = pTaskArg.assigneeid
                                                      newTask.AssigneeName = If(pTaskArg.assigneename, "")
                                                      newTask.ProjectID = pTaskArg.projectid
                                                      newTask.ProjectName = If(pTaskArg.projectname, "")
                                                      newTask.PercentageComplete = pTaskArg.percentagecomplete
                                                      newTask.TaskPriority = pTaskArg.taskpriority
                                                      ' Only an isclosed value of 1 marks the task closed.
                                                      newTask.IsClosed = pTaskArg.isclosed = 1
                                                      ' Server dates are parsed and converted to local
                                                      ' time, matching the local-clock comparisons in
                                                      ' GetTaskDueStatus.
                                                      newTask.StartDate = BELREDOR.Plugin.Func.ConvertDateString(pTaskArg.startdate).ToLocalTime()
                                                      newTask.FinishDate = BELREDOR.Plugin.Func.ConvertDateString(pTaskArg.enddate).ToLocalTime()
                                                      newTask.Repeat = If(pTaskArg.repeat, "")
                                                      newTask.Duration = pTaskArg.duration
                                                      newTask.GroupChatKey = If(pTaskArg.groupchatkey, "")
                                                      newTask.Notes = If(pTaskArg.notes, "")
                                                      ' The creator defaults to the current user when the
                                                      ' response carries 0 or less.
                                                      newTask.CreatedBy = If(pTaskArg.createdby > 0, pTaskArg.createdby, UserServices.GetCurrentUserID())
                                                      newTask.Source = source
                                                      ' The remote server ID comes from the form's last
                                                      ' recorded target, not from the response.
                                                      newTask.RemoteServerID = _remoteServerID
                                                      newTask.CreatedDate = DateTime.Now
                                                      newTask.ModifiedDate = DateTime.Now
                                                      newTask.Followers = New List(Of OTProjectTaskUserArgs)()

                                                      ' The follower list is comma-separated, and
                                                      ' non-numeric or non-positive entries are skipped:
                                                      ' "5, x, 0,9" yields followers 5 and 9.
                                                      If Not String.IsNullOrEmpty(pTaskArg.followers) Then
                                                          For Each followerText As String In pTaskArg.followers.Split(","c)
                                                              Dim followerID As Long

                                                              If Long.TryParse(followerText.Trim(), followerID) AndAlso followerID > 0 Then
                                                                  Dim follower As New OTProjectTaskUserArgs()
                                                                  follower.ServerTaskID = pTaskArg.taskid
                                                                  follower.UserID = followerID
                                                                  newTask.Followers.Add(follower)
                                                              End If
                                                          Next
                                                      End If

                                                      newTasks = New List(Of OTProjectTaskArgs) From {newTask}

                                                      Try
                                                          Dim objProjectTask As New OTProjectTask()
                                                          Dim objTaskUsers As New OTProjectTaskUsers()
                                                          Dim errorText As String = String.Empty

                                                          objProjectTask.AddProjectTask(OTDB, newTasks, source, errorText, UserServices.GetCurrentUserID(), _remoteServerID)
                                                          objTaskUsers.AddProjectTaskUsers(OTDB, newTasks, source, _remoteServerID)
                                                      Catch ex As Exception
                                                          LogData(ex)
                                                      End Try
                                                  End If

                                                  If newTasks IsNot Nothing Then
                                                      AppendTask(newTasks, False, "", _remoteServerID, True)
                                                  End If

                                                  If Not IsListView Then
                                                      ' The sync window starts five minutes before now, so
                                                      ' server-side changes made around the save are
                                                      ' picked up.
                                                      Dim lastModifiedDate As DateTime = DateTime.Now.AddMinutes(-5)

                                                      I_SYNC_TASK.SyncTasksWithServer(New SyncTaskArg() With {
                                                                                      .TaskLastModifiedDate = lastModifiedDate,
                                                                                      .Source = source,
                                                                                      .OTDB = OTDB
                                                                                      }, _remoteServerID)
                                                  End If
                                              End Sub))
            End If

        Catch ex As Exception

            LogData(ex)

        End Try
    End Sub

    ''' <summary>
    ''' "mt" gives 7, "ot" gives 9, and any other source gives 8.
    ''' </summary>
    Private Function GetEventType(ByVal source As String) As Short
        Try
            Select Case source
                Case "mt"
                    Return 7

                Case "ot"
                    Return 9

            End Select

            Return 8

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Sub mnusyncnow_Click(sender As Object, e As EventArgs) Handles mnusyncnow.Click
        Try
            ' Starts a task sync through SyncServer with argument 0.
            SyncServer.ThreadSyncTasks(0)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Right clicks are left to the tray's context menu; any other button brings up the board.
    ''' </summary>
    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick
        Try
            If e.Button = MouseButtons.Right Then
                Exit Sub
            End If

            ShowTaskBoardWindow()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Try
            ' Set before Close so that FormClosing does not turn the close into a hide.
            _exit = True
            Close()
            [Dispose](True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The check mark is toggled by code, then SetLoadChange stores it and shows or hides the tray
    ''' icon.
    ''' </summary>
    Private Sub mnuLoadStartup_Click(sender As Object, e As EventArgs) Handles mnuLoadStartup.Click
        Try
            mnuLoadStartup.Checked = Not mnuLoadStartup.Checked

            SetLoadChange(mnuLoadStartup.Checked)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
