' TaskList is a plugin list view that shows tasks inside an embedded web browser instead of native
' list controls. On load it writes an HTML shell into the browser, injects styles and script, and
' binds a script helper so page script can call back into .NET. It then reads task counts and one
' page of tasks from the local OT database and pushes them into the page with InvokeScript.
' Paging, search, assignee and the closed, hold and future filters live in fields that LoadTask
' reads on every call. The document and injected script must exist before any InvokeScript call
' can reach a page function.
Imports BELREDOR.Common.Template
Imports System.ComponentModel
Imports mshtml
Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.Task.TaskScriptHelper

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class TaskList
    Inherits BELREDOR.Plugin.List
    ''' <summary>
    ''' The helper is built with a reference to this list and becomes the browser's
    ''' ObjectForScripting, which is how page script reaches back into the form.
    ''' </summary>
    Private _taskScript As New TaskScriptHelper(Me)
    ''' <summary>
    ''' Left at its default, the year is 1, so LoadTask stops before selecting a row or refreshing
    ''' the page until a later date is stored here.
    ''' </summary>
    Private _lastDate As Date
    ''' <summary>
    ''' Page size and page number are passed straight to GetProjectTaskList, and LoadTask advances
    ''' _pageIndex after each fetch, so each call asks for the next block of 20.
    ''' </summary>
    Private _pageCount As Short = 20
    Private _pageIndex As Short = 0
    Private _searchVal As String = String.Empty
    Private _assignee As Long = 0
    Private _isBackwardSyncTask As Boolean
    Private _includeClosedTasks As Boolean
    Private _isShowingHoldTasks As Boolean
    Private _htmlDocument As IHTMLDocument2
    ''' <summary>
    ''' TaskKey picks which task set is shown. "M" and "A" are the same type codes that
    ''' UpdateTaskCount matches. The key is also used to look up a user ID and a chat room key.
    ''' </summary>
    Public TaskKey, TaskMode As String
    Private _scrollbarTimer As Timer
    Private _scrollbarToggleValue As Short = -1

    Private _tupleTask As Tuple(Of Long, String, Long)
    Private _taskSubmitApproval As TaskSubmitForApproval

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents webTask As Common.WebBrowserEx
    Friend WithEvents cmsTask As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tssDelete As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSync As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEditTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDuplicateTask As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClosedTasks As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tssShowClosedTasks As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents cmsSettings As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuTaskRefresh As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As ToolStripMenuItem
    Friend WithEvents mnuSigninOT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSignoutOT As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOTSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuHoldTasks As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDiscuss As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTaskNotification As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnuDueDate As ToolStripMenuItem
    Friend WithEvents mnuTodayDueDate As ToolStripMenuItem
    Friend WithEvents mnuTomorrowDueDate As ToolStripMenuItem
    Friend WithEvents mnuFutureTasks As ToolStripMenuItem

#Region "Control Specific Methods"
    ''' <summary>
    ''' Name is set before PluginName, so the plugin is registered as "Task".
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Icon = My.Resources.tasks_unsel_light
        DarkIcon = My.Resources.tasks_unsel
        SelectedIcon = My.Resources.tasks_sel

        Name = "Task"
        PluginName = Name
        DoubleBuffered = True
        ' Double buffering is pushed down to every child control to reduce flicker as the browser
        ' redraws.
        Moddoublebuffer.DoubleBufferedToAllControls(Me)
    End Sub

    ''' <summary>
    ''' The order is deliberate: the document and ObjectForScripting are set up first, then the base
    ''' CSS and JS, and only after that the counts and tasks that call page functions. Any exception
    ''' skips the remaining steps and is only logged.
    ''' </summary>
    Private Sub TaskList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            TaskKey = "M"
            TaskMode = "D"

            BrowserControlDocumentWrite()
            AssignStyleSheet(webTask)
            SetTaskNotification()
            UpdateTaskCount()
            SetDetaultTaskType()
            LoadTask()
            AddHandlers()
            webTask.Document.InvokeScript("setScrollListener", New [String]() {GetCustomScrollbarTheme()})
            ' The dark sheet is appended after the base sheet so its rules come later and win.
            If IS_DARK_THEME = True Then
                AppendStyleSheet(webTask)
            End If

            SetOTAccount()
            SetOTLoginName()
            Dim otTaskStatus As OTTaskStatus = New OTTaskStatus()
            Dim otTaskStatusList As Integer = otTaskStatus.GetTaskStatusCount(OTDB)
            ' A sync is requested when the OT database holds no task status rows, or when the
            ' delayed start work has not yet finished.
            If otTaskStatusList = 0 OrElse IS_MORE_DELAY_EXECUTION_DONE = False Then
                Actions.RequestEventsOrSyncTasks()
            End If

            ChangeLanguage()
            'to close reminder notification popup
            Actions.CloseReminderNotificationPopup()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With no languages loaded, the menus keep their designer text. The sign-in and sign-out
    ''' captions sit in Tag rather than Text and are translated only when the sync provider shows a
    ''' login.
    ''' </summary>
    Private Sub ChangeLanguage()
        Try
            If PLUGIN_HOST.LanguageCount() = 0 Then
                Exit Sub
            End If

            mnuTaskRefresh.Text = ChangeLanguageForText("Refresh")

            mnuHelp.Text = ChangeLanguageForText("Help")

            mnuNewTask.Text = ChangeLanguageForText("New Task")

            mnuEditTask.Text = ChangeLanguageForText("Edit Task")
            mnuDiscuss.Text = ChangeLanguageForText("Discuss")
            mnuDuplicateTask.Text = ChangeLanguageForText("Duplicate Task")
            mnuDelete.Text = ChangeLanguageForText("Delete Task")
            mnuClosedTasks.Text = ChangeLanguageForText("Show Closed Tasks")
            mnuHoldTasks.Text = ChangeLanguageForText("Show Hold Tasks")
            mnuSync.Text = ChangeLanguageForText("Sync Now")

            mnuTaskNotification.Text = ChangeLanguageForText("Show Pending Task Notification")

            mnuFutureTasks.Text = ChangeLanguageForText("Show Future Tasks")

            mnuDueDate.Text = ChangeLanguageForText("Set Due Date")
            mnuTodayDueDate.Text = ChangeLanguageForText("Today")
            mnuTomorrowDueDate.Text = ChangeLanguageForText("Tomorrow")

            If I_SYNC_TASK.ShowLogin = True Then
                mnuSigninOT.Tag = ChangeLanguageForText(CStr(mnuSigninOT.Tag))
                mnuSignoutOT.Tag = ChangeLanguageForText(CStr(mnuSignoutOT.Tag))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The HTML is written only while no document exists, so a second call keeps the current page.
    ''' It combines the login markup and the main task markup in one body.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If webTask.Document Is Nothing Then
                Dim html As String = String.Format("<html><body>{0}{1}</body></html>", GetLoginHtml(), GetTaskMainHtml())
                webTask.DocumentText = html
                webTask.Document.Write(html)
            End If
            If webTask.ObjectForScripting Is Nothing Then
                webTask.ObjectForScripting = _taskScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base sheet is created at index 0 so that any sheet added later overrides it. Helper JS
    ''' and scrollbar JS go into one script element appended to head, which defines the functions
    ''' that the later InvokeScript calls need.
    ''' </summary>
    Private Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim name As String = wBrowser.Name
            Dim mainsheet As IHTMLStyleSheet = DirectCast(wBrowser.Document.DomDocument, IHTMLDocument).createStyleSheet("", 0)
            mainsheet.cssText = HtmlHelper.GetStyles() & vbCrLf & GetCustomScrollbarMinCSS()

            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As IHTMLScriptElement = CType(scriptEl.DomElement, IHTMLScriptElement)
            element.text = HtmlHelper.GetJS() & vbCrLf & GetCustomScrollbarJS(True)
            head.AppendChild(scriptEl)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The body class is set to "dark-theme" or cleared with an empty string. A new sheet is always
    ''' added at the end of styleSheets, but it gets CSS only in dark theme, so in light theme it
    ''' stays empty. Each call adds one more sheet.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            If wBrowser.Document Is Nothing Then
                Exit Sub
            End If

            Dim cssName As String = String.Empty
            If IS_DARK_THEME = True Then
                cssName = "dark-theme"
            End If
            wBrowser.Document.InvokeScript("setbodyclassname", New [String]() {cssName})

            Dim document As IHTMLDocument = CType(wBrowser.Document.DomDocument, IHTMLDocument)
            Dim mainsheet As IHTMLStyleSheet = document.createStyleSheet("", document.styleSheets.length)
            If IS_DARK_THEME Then
                mainsheet.cssText = HtmlHelper.GetThemeCss()
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A theme change reapplies the body class and sheet, then passes the new scrollbar theme to
    ''' page script.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            AppendStyleSheet(webTask)
            webTask.Document.InvokeScript("changecustomscrollbartheme", New [String]() {GetCustomScrollbarTheme()})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub SetTemplateColor()
        SuspendLayout()
        Try

        Catch ex As Exception
            LogData(ex)
        End Try
        ResumeLayout()
    End Sub

    Private Sub OnFocusList()
        Focus()
    End Sub

    ''' <summary>
    ''' "h" hides the task title when a right-side plugin is enabled; "s" shows it otherwise.
    ''' </summary>
    Private Sub OnHideTitle()
        Try
            If _host.IsRightSidePluginEnabled() Then
                webTask.Document.InvokeScript("showtasktitle", New [String]() {"h"})
            Else
                webTask.Document.InvokeScript("showtasktitle", New [String]() {"s"})
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The query uses every filter field, plus the state of the future tasks menu. Rows are
    ''' appended to the page, and the page index is advanced even when the list is empty. On the
    ''' first call, page 0 is loaded and _pageIndex becomes 1.
    ''' </summary>
    Private Sub LoadTask()
        Try
            Dim otProjectTaskArgs As List(Of OTProjectTaskArgs) = New OTProjectTask().GetProjectTaskList(OTDB, OT_USER_ID, TaskMode, TaskKey, UserServices.GetCurrentUserID(), _pageIndex, _pageCount, _searchVal, _assignee, _includeClosedTasks, _isShowingHoldTasks, ModCommon.UserID(TaskKey), UserServices.GetChatRoomKey(TaskKey), "", False, mnuFutureTasks.Checked, True)

            AppendTask(otProjectTaskArgs, False, 0)
            _pageIndex += 1
            ShowTaskLoader(otProjectTaskArgs)
            If _lastDate.Year <= 1900 Then
                Exit Sub
            End If
            SelectActiveRow()
            webTask.Document.InvokeScript("refreshtask")
        Catch ex As Exception
            Common.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The labels default to the translated "My" and "All", and a count is added only when it is
    ''' above zero. For example, type "M" with a count of 5 gives "My (5)", while a count of 0
    ''' leaves the plain "My".
    ''' </summary>
    Private Sub UpdateTaskCount()
        Try
            Dim projectTaskCount As List(Of OTTaskCountArgs) = New OTProjectTask().GetProjectTaskCount(OTDB, OT_USER_ID, UserServices.GetCurrentUserID(), mnuFutureTasks.Checked, False)

            ' A Nothing result leaves the count menu in the page unchanged.
            If projectTaskCount Is Nothing Then
                Exit Sub
            End If
            Dim my As String = ChangeLanguageForText("My")
            Dim all As String = ChangeLanguageForText("All")
            For Each count As OTTaskCountArgs In projectTaskCount
                Select Case count.Type
                    Case "M"
                        If count.Count > 0 Then
                            my = String.Format(ChangeLanguageForText("My") & " ({0})", count.Count)
                        End If
                    Case "A"
                        If count.Count > 0 Then
                            all = String.Format(ChangeLanguageForText("All") & " ({0})", count.Count)
                        End If
                End Select
            Next


            Dim myChatRooms As String = GetChatRoomsMenusWithCount()
            ' Entries are split by ";" and fields by "||": label, type code, then "D". With 5 and
            ' 12 the string starts "My (5)||M||D;All (12)||A||D;", followed by the chat room menu
            ' entries.
            Dim countStr As String = String.Format("{0}||{2}||D;{1}||{3}||D;{4}", my, all, "M", "A", myChatRooms)

            webTask.Document.InvokeScript("updatetaskcount", New [String]() {countStr})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
