' Runs a task editor whose whole interface is an HTML page built in code and shown in the embedded
' WebBrowser webTask. The form pushes data into the page by calling named script functions with
' InvokeScript, and the page calls back through the scripting object (window.external).
' Construction only stores defaults and the key. Initiate and Load write the page, inject its CSS
' and JavaScript, then either fill new-task defaults (server task ID 0) or load an existing task,
' its users, dates and reminder from the local database. Event callbacks and the thread-pool user
' sync reach the page through BeginInvoke. The form registers itself under Key in CollectionHelper
' while open and removes itself on close.
Imports mshtml
Imports System.Text
Imports BELREDOR.Common
Imports BELREDOR.User
Imports BELREDOR.Plugin
Imports System.Threading
Imports OM.Packet
Imports Newtonsoft.Json
Imports BELREDOR.OMDB
Imports BELREDOR.OMDB.DTO

''' <summary>
''' Almost every method catches its exceptions and passes them to LogData instead of letting them
''' propagate, so a failing step leaves the page partly filled rather than stopping the form.
''' </summary>
Public Class TaskDetail
    ''' <summary>
    ''' Set by CanCloseMe once the discard check has passed, so FormClosing does not ask again.
    ''' </summary>
    Private _isClosingByEsc As Boolean
    Private _serverTaskID As Long
    Private _source As String
    ''' <summary>
    ''' Callers set this to True just before closing the form in code after a save, so FormClosing
    ''' returns at once and skips the discard prompt.
    ''' </summary>
    Public IsFormClose As Boolean = False
    ''' <summary>
    ''' Zero means no preset assignee; SetNewTaskValues replaces zero with the current user when
    ''' there is no project.
    ''' </summary>
    Private _defaultAssignee As Long
    ''' <summary>
    ''' Zero means no preset follower; a positive value adds that user as a follower in
    ''' SetNewTaskValues.
    ''' </summary>
    Private _defaultFollower As Long
    ''' <summary>
    ''' Preset name for a new task, applied once by SetNewTaskValues and then set to Nothing so a
    ''' later reload does not apply it again.
    ''' </summary>
    Private _defaultTaskName As String
    Private _defaultDescription As String
    ''' <summary>
    ''' Time of the last accepted Alt+S, used by webTask_PreviewKeyDown to drop repeated save
    ''' shortcuts.
    ''' </summary>
    Private _previewKeyDownTime As DateTime
    ''' <summary>
    ''' Key of the conversation that receives the notification after a successful save;
    ''' OnAddResponse can fill it when it is empty.
    ''' </summary>
    Private _parentKey As String
    ''' <summary>
    ''' When set and an existing task is saved with no parent key, OnAddResponse closes this form
    ''' and opens the task's group chat instead.
    ''' </summary>
    Private _openParentKey As String
    Private _isChatRoom As Boolean
    ''' <summary>
    ''' Filled on a thread-pool thread by SetProjectUsers, and only when IsOTTask is true; until
    ''' then it is Nothing.
    ''' </summary>
    Private _projectUsers As List(Of ProjectUserArg)
    Public ReadOnly Property ServerTaskID As Long
        Get
            Return _serverTaskID
        End Get
    End Property

    ''' <summary>
    ''' Replaces a Nothing backing value with an empty string on first read, so callers can compare
    ''' it without a null check.
    ''' </summary>
    Public ReadOnly Property Source As String
        Get
            If _source Is Nothing Then _source = String.Empty
            Return _source
        End Get
    End Property

    ''' <summary>
    ''' Same lazy replacement as Source, so readers get an empty string instead of Nothing.
    ''' </summary>
    Public ReadOnly Property OpenParentKey As String
        Get
            If _openParentKey Is Nothing Then _openParentKey = String.Empty
            Return _openParentKey
        End Get
    End Property
    ''' <summary>
    ''' Holds a reference to this form and is installed as webTask.ObjectForScripting, so page calls
    ''' such as window.external.CloseMe and window.external.SetReminderTime reach it.
    ''' </summary>
    Private _taskScript As New TaskScriptHelper(Me)
    ''' <summary>
    ''' Declared here but not read by any method in this class.
    ''' </summary>
    Private _htmlDocument As IHTMLDocument2

    Public ReadOnly Property ProjectUsers As List(Of ProjectUserArg)
        Get
            Return _projectUsers
        End Get
    End Property

    ''' <summary>
    ''' Stores the presets and computes Key; the HTML page is not built here but in Initiate and
    ''' Load, so no script call can run yet.
    ''' </summary>
    Public Sub New(serverTaskID As Long, Optional ByVal assignee As Long = 0, _
   Optional ByVal pName As String = "", Optional ByVal pSource As String = "", Optional ByVal taskName As String = "", _
   Optional ByVal description As String = "", Optional follower As Long = 0, _
   Optional parentKey As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal openParentKey As String = "")

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DoubleBuffered = True
        ' Double buffering is turned on for the form and its child controls to cut flicker while
        ' the browser page redraws.
        DoubleBufferedToAllControls(Me)
        SetBGColor()
        ' Key depends only on the server task ID, so two forms for the same task get the same key;
        ' Initiate uses this to avoid registering a second entry.
        Key = TaskActions.MakeTaskKey(serverTaskID)
        _serverTaskID = serverTaskID
        _defaultAssignee = assignee
        _defaultFollower = follower
        _source = pSource
        _defaultTaskName = taskName
        _defaultDescription = description
        _parentKey = parentKey
        _openParentKey = openParentKey
        _isChatRoom = isChatRoom
        ' ProjectName is a public field; for a new task it is either a project name or a chat room
        ' key, and SetProjectHeader decides which from the source.
        ProjectName = pName
        SetTabImage()
        ' Sets the window title, which for an existing task needs a database read of the task
        ' number.
        SetName()
    End Sub

    ''' <summary>
    ''' Runs before Load. It registers the form in the shared task collection unless its key is
    ''' already there, then writes the page so that the document exists early.
    ''' </summary>
    Private Sub TaskDetail_Initiate() Handles MyBase.Initiate
        Try
            ' Checking first stops a duplicate key from being added when a form for the same task
            ' is already registered.
            If Not CollectionHelper.CheckTaskExists(Key) Then
                CollectionHelper.AddTask(Key, Me)
            End If

            BrowserControlDocumentWrite()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters. The page must exist and the injected JavaScript must be in place before
    ''' any InvokeScript call, because every page function named in this class lives in that script.
    ''' The user sync goes to the thread pool because it talks to the server.
    ''' </summary>
    Private Sub TaskDetail_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            KeyPreview = True
            ' Does nothing if Initiate already wrote the page, because the write is guarded on
            ' Document being Nothing.
            BrowserControlDocumentWrite()
            AssignStyleSheet(webTask)
            AddHandlers()
            LoadTask()
            webTask.Document.InvokeScript("onfocustaskname")
            ' Runs off the UI thread. SetProjectUsers hands its page update back through
            ' BeginInvoke.
            ThreadPool.QueueUserWorkItem(Sub() SetProjectUsers())
            ' Called directly with Nothing arguments so the page runs its resize layout once, even
            ' though no size change happened.
            webTask_SizeChanged(Nothing, Nothing)
            webTask.Document.InvokeScript("timeoutcalltasknametexarearow")
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Places a DateTimePicker from an "x,y" string. For "120,40" with a visible 30-pixel title bar
    ''' and zero margins, the y value becomes 40 + 30 + 0 + 0 = 70, and the picker goes to (120,
    ''' 74).
    ''' </summary>
    Private Sub SetDateControlLocation(ByVal dtp As DateTimePicker, ByVal dateLocation As String)
        Try

            ' A string without a comma leaves one part, so dLocation(1) throws and the exception
            ' is logged with the picker unmoved.
            Dim dLocation() As String = dateLocation.Split(",")
            Dim templateTop As Short
            ' If the y part does not parse as a Short, templateTop stays 0 and the picker is
            ' placed from the title bar offset alone.
            Short.TryParse(dLocation(1), templateTop)

            If pnlTitlebar.Visible Then
                templateTop += pnlTitlebar.Height + pnlTitlebar.Margin.Top + pnlTitlebar.Margin.Bottom
            End If

            ' dLocation(0) is a string converted implicitly to an integer here; a non-numeric x
            ' throws and is logged.
            dtp.Location = New Point(dLocation(0), templateTop + 4)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Undoes what Initiate and EditValues set up: it removes the collection entry under the
    ''' current Key, tells listeners the tab is no longer selected and detaches the event handlers.
    ''' </summary>
    Private Sub TaskDetail_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            CollectionHelper.DeleteTask(Key)
            TaskEventHandlers.RaiseUnselectTab(ServerTaskID)
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The page function containscontent returns "c" when the editor holds input, and any other
    ''' value gives False. If the call throws, the exception is logged and the function falls
    ''' through, returning the Boolean default, False.
    ''' </summary>
    Public Function ContainsContent() As Boolean
        Try
            If CStr(webTask.Document.InvokeScript("containscontent")).Equals("c") Then
                Return True
            End If
            Return False
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Closing is allowed without a prompt when IsFormClose is set, when the form is in the default
    ''' view, or when an earlier check already approved it. Otherwise CanCloseMe runs the discard
    ''' prompt and cancels the close if the user declines.
    ''' </summary>
    Private Sub TaskDetail_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If IsFormClose Then Return

            ' CanCloseMe is called with its default argument True, so a passed check also sets
            ' _isClosingByEsc and a second closing pass is not prompted again.
            If Not _defaultView AndAlso Not _isClosingByEsc AndAlso Not CanCloseMe Then
                e.Cancel = True
                Return
            End If
            ' Clears any text selection in the task name box before the form goes away.
            webTask.Document.InvokeScript("clearselection", New String() { _
                                                 "txttaskname"})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the tab icon, its image name and the plugin name the host shows for this form.
    ''' </summary>
    Private Sub SetTabImage()
        TabImage = My.Resources.tab_n_task
        TabImageName = GetPluginFileName()
        PluginName = "Task"
    End Sub

    ''' <summary>
    ''' Close raises FormClosing, so callers that must not be prompted set IsFormClose first.
    ''' Dispose follows, and in the default view the hosting tab is closed as well.
    ''' </summary>
    Public Sub CloseForm()
        Try
            Close()
            Dispose(True)
            If _defaultView Then
                CloseTab()
            End If

        Catch ex As Exception
            LogData("closeNotes", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the theme layer. The body class becomes "dark-theme" or empty, and a new stylesheet is
    ''' inserted at index styleSheets.length, after all existing sheets, so its rules override the
    ''' base styles. It is called again on each theme change, adding one more sheet each time.
    ''' </summary>
    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            ' The page may not exist yet when a theme change arrives; in that case the method does
            ' nothing.
            If wBrowser.Document Is Nothing Then
                Return
            End If
            Dim class_name As String = String.Empty
            If Template.IS_DARK_THEME Then
                class_name = "dark-theme"
            End If
            wBrowser.Document.InvokeScript("setbodyclassname", New String() {class_name})
            Dim doc As IHTMLDocument2 = CType(wBrowser.Document.DomDocument, IHTMLDocument2)
            ' In the light theme the new sheet stays empty, so only the body class changes.
            Dim css As IHTMLStyleSheet2 = DirectCast(CType(doc.createStyleSheet("", doc.styleSheets.length), Object), IHTMLStyleSheet2)
            If Template.IS_DARK_THEME Then
                css.cssText = HtmlHelper.GetDetailThemeCss
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the markup placed inside the page body. Control IDs, tab indexes and the inline
    ''' handler names must match the injected JavaScript and the InvokeScript calls elsewhere in
    ''' this class. On an exception it logs and returns Nothing.
    ''' </summary>
    Private Function GetTaskHTML() As String
        Try
            ' Each EmbedImageToSourcePath call returns a path that the markup uses as an image
            ' src; the calls whose result is discarded keep only whatever the helper does when it
            ' is called.
            Dim _defaultImage As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
            HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.dots3, "dots3.png")
            Dim _upImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.up2, "up2.png")
            Dim _downImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.down2, "down2.png")
            Dim _upImageBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.up2_blue, "up2b.png")
            Dim _downImageBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.Resources.down2_blue, "down2b.png")
            HtmlHelper.EmbedImageToSourcePath(My.Resources.reminder_sel, "reminder_sel.png")
            Dim _unReminderImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.reminder_unsel, "reminder_unsel.png")
            HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc2, "closegc2.png")
            Dim _arrowDownImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_g, "arrow_g.png")
            Dim _arrowDownImageBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_b, "arrow_b.png")
            Dim _clockImage As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.clock_16, "clock_16.png")
            ' Tab order runs: name 1, start date and time 2, due date and time 3, assignee 4,
            ' status 5, followers 6, percentage 7, priority 8, description 9, reminder 10, Save
            ' 11, Cancel 12. Each date shares its index with its time box.
            Dim sb As New StringBuilder

            With sb
                .Append("<div class='project-header'><img class='project-img' /><span class='project-name'></span></div>")
                .Append("<div id='row1' class='column column-100'>")
                .AppendFormat("<div class='control-box' onclick=""focustocontrol('txttaskname')""><label class='caption'>{0}</label><br />", ChangeLanguageForText("Task Name"))
                ' The task name is a contentEditable div, not an input, so the script reads and
                ' writes its content rather than a value attribute.
                .Append("<div class='form-control text-input text-area text-area-name' id='txttaskname' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);' tabindex='1'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div id='row2' class='column clear column-only-30'>")
                'START OF Start Date
                .AppendFormat("<div class='control-box padding-top'><label class='caption'>{0}</label><br />", ChangeLanguageForText("Start Date"))
                .Append("<input type='text' id='txtstartdate' tabindex='2' class='form-control text-input start-date' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ondatechange(this);' onkeydown='txtstartdatekeydown(this, event);' />")
                .AppendFormat("<img id='imgstarttime' src=""{0}"" /> ", _clockImage)
                .Append("<input type='text' id='txtstartdatetime' tabindex='2' class='form-control text-input start-time' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ontimechange(this);'  onkeydown='txtstartdatetimekeydown(this, event);' />")
                .Append("</div>")
                'END OF Start Date

                .AppendFormat("<div class='control-box no-height padding-top' onclick=""focustocontrol('asearch')""><label class='caption'>{0}</label><br /><ul id='assignee' class='search-user assignee lassignee' onclick=""document.getElementById('asearch').focus();""><li class='noborder'><input class='form-control text-input search-input' id='asearch' tabindex='4' onkeyup='javascript: searchassignee(this, event);' onkeydown='javascript: selectassignee(this, event);' onfocus='javascript: onfocusctrl(this.parentElement.parentElement);' onblur='javascript: onblurctrl(this.parentElement.parentElement);' type='text'><input disabled='disabled' class='form-control text-input search-suggestion' id='asuggestion' type='text'></li></ul></div>", ChangeLanguageForText("Assignee"))
                .Append("<div id ='assignee-search-list'></div>")
                .Append("</div>")

                .Append("<div id='row3' class='column clear-padding-left column-70'>")
                .AppendFormat("<div class='control-box padding-top'><label class='caption'>{0}</label><br />", ChangeLanguageForText("Due Date"))
                .Append("<input type='text' id='txtenddate' tabindex='3' class='form-control text-input end-date' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ondatechange(this);'  onkeydown='txtenddatekeydown(this, event);' />")
                .AppendFormat("<img id='imgendtime' src=""{0}"" />", _clockImage)
                .Append("<input type='text' id='txtenddatetime' tabindex='3' class='form-control text-input end-time' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onchange='javascript:ontimechange(this);' onkeydown='txtenddatetimekeydown(this, event);' />")
                .Append("</div>")

                ' The status select is built from the database for the current source, so its
                ' options differ between sources and are rebuilt in EditValues when the source
                ' changes.
                .AppendFormat("<div class='control-box status-control-box padding-top' onclick=""focustocontrol('cbostatus')""><label class='caption'>{1}</label><br />{0}</div>", GetStatusSelectBoxHtml, ChangeLanguageForText("Status"))
                .Append("</div>")

                .Append("<div id='row4' class='column column-100 clear'>")
                .AppendFormat("<div class='control-box no-height padding-top' onclick=""focustocontrol('fsearch')""><label class='caption'>{0}</label><br /><ul id='follower' class='search-user followers lfollowers' onclick=""document.getElementById('fsearch').focus();""><li class='noborder'><input class='form-control text-input search-input' id='fsearch' tabindex='6' onkeyup='javascript: searchfollowers(this, event);' onkeydown='javascript: selectfollower(this, event);' onfocus='javascript: onfocusctrl(this.parentElement.parentElement);' onblur='javascript: onblurctrl(this.parentElement.parentElement);' type='text'><input disabled='disabled' class='form-control text-input search-suggestion' id='fsuggestion' type='text'></li></ul></div>", ChangeLanguageForText("Followers"))
                .Append("<div id ='follower-search-list'></div>")
                .Append("</div>")

                ' The extra fields start visible for an existing task (ID > 0) and hidden for a
                ' new one; the arrow image at row 7 starts in the matching state.
                .AppendFormat("<div id='more-fields' style='display:{0}' class='clear'>", IIf(_serverTaskID > 0, "inline", "none"))

                .Append("<div id='row5' class='column column-only-30'>")
                ' Percentage runs from 0 to 100 in steps of 10, with 0 shown as a blank option.
                .AppendFormat("<div class='control-box' onclick=""focustocontrol('cbopercentage')""><label class='caption'>{0}</label><br /><select id='cbopercentage' tabindex='7' class='form-control lpercentage' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='javascript: cbopercentagekeydown(this, event);'><option value='0'></option><option value='10'>10</option><option value='20'>20</option><option value='30'>30</option><option value='40'>40</option><option value='50'>50</option><option value='60'>60</option><option value='70'>70</option><option value='80'>80</option><option value='90'>90</option><option value='100'>100</option></select></div>", ChangeLanguageForText("Percentage Completed"))
                .Append("</div>")

                .Append("<div class='column clear-padding-left column-70'>")
                ' Priority option values come from one of two enums, chosen by source, so the
                ' saved number depends on which source the form was built for.
                .AppendFormat("<div class='control-box' onclick=""focustocontrol('cbopriority')""><label class='caption'>{1}</label><br /><select id='cbopriority' tabindex='8' class='form-control lpriority' onkeydown='javascript: cboprioritykeydown(this, event);' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);'>{0}</select></div>", GetPrioritySelectBoxOptionHtml(Source), ChangeLanguageForText("Priority"))
                .Append("</div>")

                .Append("<div class='column column-100'>")
                .Append("<div class='control-box padding-top' onclick=""focustocontrol('txtdescription')"">")
                .AppendFormat("<label class='caption'>{0}</label><br />", ChangeLanguageForText("Description"))
                .Append("<div class='form-control text-input text-area text-area-description' id='txtdescription' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);' tabindex='9'><pre></pre></div>")
                .Append("</div>")
                .Append("</div>")

                .Append("<div id='row6' class='column column-100'>")
                .Append("<div id='reminder-box' class='control-box padding-top reminder-box' onclick=""focustocontrol('txtreminderdate')""><div class='reminder-round-box'>")
                .AppendFormat("<img id='imgreminder' src=""{0}"" title='{1}' />" _
                              , _unReminderImage, ChangeLanguageForText("Reminder"))
                ' A change to the reminder box makes the page swap the reminder icon, via
                ' changereminderimg.
                .Append("<input id='txtreminderdate' type='text' class='form-control text-input custom-date' onchange='changereminderimg(this.value)' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);'  onkeydown='txtreminderkeydown(this, event);' tabindex='10' placeholder='" & ChangeLanguageForText("Set Reminder") & "'>")
                .AppendFormat("<img id='imgreminderarrow' class='reminder-arrow' src=""{0}"" onmouseover='this.src=""{1}""' onmouseout='this.src=""{0}""' onclick='javascript: togglecontextmenu(""remindertime"", -100);' />" _
                              , _arrowDownImage, _arrowDownImageBlue)

                ' START OF Reminder Context
                .Append("<div class='popover left' onkeydown='txtreminderlistkeydown(this, event);' id='au_remindertime' style='display: none;' >")
                .Append("<div class='popover-content'>")
                .Append("<ul class='popover-list'>")
                ' Each menu item's id equals its minute count, and clicking it passes that count
                ' to SetReminderTime on the scripting object.
                .AppendFormat("<li class='popover-item' id='5' onclick='javascript: window.external.SetReminderTime(5)'>{0}</li>", ChangeLanguageForText("Remind me in 5 mins"))
                .AppendFormat("<li class='popover-item' id='10' onclick='javascript: window.external.SetReminderTime(10)'>{0}</li>", ChangeLanguageForText("Remind me in 10 mins"))
                .AppendFormat("<li class='popover-item' id='15' onclick='javascript: window.external.SetReminderTime(15)'>{0}</li>", ChangeLanguageForText("Remind me in 15 mins"))
                .AppendFormat("<li class='popover-item' id='30' onclick='javascript: window.external.SetReminderTime(30)'>{0}</li>", ChangeLanguageForText("Remind me in 30 mins"))
                .AppendFormat("<li class='popover-item' id='60' onclick='javascript: window.external.SetReminderTime(60)'>{0}</li>", ChangeLanguageForText("Remind me in 1 hour"))
                .AppendFormat("<li class='popover-item' id='120' onclick='javascript: window.external.SetReminderTime(120)'>{0}</li>", ChangeLanguageForText("Remind me in 2 hours"))
                .AppendFormat("<li class='popover-item' id='240' onclick='javascript: window.external.SetReminderTime(240)'>{0}</li>", ChangeLanguageForText("Remind me in 4 hours"))
                .Append("</ul>")
                .Append("</div>")
                .Append("</div>")
                ' END OF Reminder Context

                .Append("</div></div>")
                .Append("</div>")

                .Append("</div><br /><br />")
                .Append("<div id='row7' class='column column-100 padding-top clear'>")
                'More Fields
                .AppendFormat("<img id='more-field' class='more-field-img' src=""{2}"" onmouseover='javascript:mouseoverarrowimage(this,""{3}"",""{4}"");' onmouseout='javascript:mouseoutarrowimage(this,""{1}"",""{0}"");' onclick='togglemorefields(""{0}"",""{1}"");' />", _downImage, _upImage, IIf(_serverTaskID > 0, _upImage, _downImage), _upImageBlue, _downImageBlue)

                ' Cancel goes through window.external.CloseMe, a .NET call, rather than closing
                ' inside the page, so the form's own closing checks apply.
                .AppendFormat("<input type='button' id='canceltask' class='btn btn-xs btn-secondary pull-right margin-left-5' value='{0}' onclick='javascript: window.external.CloseMe();' tabindex='12' title='{0}' />", ChangeLanguageForText("Cancel"))
                ' Save runs the page function addtask; the result comes back later through
                ' OnAddResponse.
                .AppendFormat("<input type='button' id='savetask' class='btn btn-xs btn-success pull-right' value='{0}' onclick='javascript: addtask(this);' tabindex='11' title='{0}' />", ChangeLanguageForText("Save"))
                ' Loading indicator beside the Save button, its image chosen by the current
                ' template.
                .AppendFormat("<img class='pull-right add-load' src=""{0}"" />", _defaultImage)

                .Append("</div>")
                .Append("<div id='row8' class='column column-100'><span class='alert' id='status'></span></div>")

                .Append("<div id='bottom-container' class='column column-100'>")
                .Append("<div class='created-by'></div>")
                .Append("</div>")
            End With

            Return sb.ToString

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the status options in the cbostatus select, using the _source held when the page is
    ''' built.
    ''' </summary>
    Private Function GetStatusSelectBoxHtml() As String
        Try
            Dim sbStatus As New StringBuilder
            sbStatus.Append("<select id='cbostatus' tabindex='5' class='form-control lstatus' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='statusselectkeydown(this, event);' >")
            sbStatus.Append(GetStatusSelectBoxOptionHtml(_source))
            sbStatus.Append("</select>")
            Return sbStatus.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' One option per status returned for the source. Each option carries the status ID as its
    ''' value, a translated name, a closed attribute (IsClosed passed through CBit) and
    ''' systemdefined, which the page script can read.
    ''' </summary>
    Private Function GetStatusSelectBoxOptionHtml(source As String) As String
        Try
            Dim lst As New OTTaskStatus
            Dim sb As New StringBuilder
            Dim statuses As List(Of OTTaskStatusArgs) = lst.GetTaskStatusList(OTDB, source)
            For Each status As OTTaskStatusArgs In statuses
                sb.AppendFormat("<option value='{0}' closed='{2}' systemdefined='{3}'>{1}</option>", status.TaskStatusId, ChangeLanguageForText(status.TaskStatusName), CBit(status.IsClosed), status.SystemDefined)
            Next
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds three options, High, Normal and Low, with Normal preselected. The numeric values come
    ''' from OTTaskPriority when ModCommon.IsOTTask accepts the source and from TaskPriority
    ''' otherwise, so the same label can carry different numbers.
    ''' </summary>
    Private Function GetPrioritySelectBoxOptionHtml(ByVal source As String) As String
        Try
            Dim highValue As Short
            Dim normalValue As Short
            Dim lowValue As Short
            If (ModCommon.IsOTTask(source)) Then
                highValue = OTTaskPriority.High
                normalValue = OTTaskPriority.Normal
                lowValue = OTTaskPriority.Low
            Else
                highValue = TaskPriority.High
                normalValue = TaskPriority.Normal
                lowValue = TaskPriority.Low
            End If

            Return String.Format("<option value='{0}'>{3}</option>" & _
                                 "<option value='{1}' selected>{4}</option>" & _
                                 "<option value='{2}'>{5}</option>", highValue, normalValue, lowValue, ChangeLanguageForText("High"), ChangeLanguageForText("Normal"), ChangeLanguageForText("Low"))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' A new task is titled "New Task" in the current language. An existing one is titled by its
    ''' task number, which needs a database read of the task by ID and source.
    ''' </summary>
    Private Sub SetName()
        Try
            If _serverTaskID = 0 Then
                Text = ChangeLanguageForText("New Task")
                Return
            End If
            Dim oTask As New OTProjectTask
            Dim task As OTProjectTaskArgs = oTask.GetProjectTask(OTDB, _serverTaskID, _source)
            Text = ToTaskNumber(task.TaskNumber)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Resolves ProjectName against the local projects for the current source. On a match it adopts
    ''' the project's ID and source, so the IsOTTask test that follows depends on the project found.
    ''' For other sources ProjectName is treated as a chat room key.
    ''' </summary>
    Private Sub SetProjectHeader()
        Try
            If String.IsNullOrEmpty(ProjectName) Then Return
            Dim project As OTProjectArgs = New OTProject().GetProjectByName(OTDB, ProjectName, _source)
            If project IsNot Nothing Then
                ProjectID = project.ProjectID
                ' Changing _source here changes later status, priority and IsOTTask results for
                ' this form.
                _source = project.Source
            End If
            If IsOTTask() Then
                Dim projectImagePath As String
                projectImagePath = HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_25_g, "ot_25_g.png")
                ' The header receives the project ID, name and a fixed project icon.
                webTask.Document.InvokeScript("setprojectheader", New String() {ProjectID, ProjectName, projectImagePath})
            Else
                Dim chatroom As ChatRoomInfo = UserServices.GetChatRoom(ProjectName)
                If chatroom IsNot Nothing Then
                    ' For chat rooms the key, room name and room photo are sent; if the room is
                    ' not found, the header is left as it was.
                    webTask.Document.InvokeScript("setprojectheader", New String() {ProjectName, chatroom.ChatRoomName, chatroom.PhotoPath})
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills defaults for a new task in three cases: a project with the OT test true, a chat room
    ''' project, or no project at all. The first case returns early, so the preset name and
    ''' description at the end are applied only in the other two.
    ''' </summary>
    Private Sub SetNewTaskValues()
        Try
            ' Resets the time boxes first so values from a task shown before do not stay in the
            ' page.
            webTask.Document.InvokeScript("resettimecontrols")
            If Not String.IsNullOrEmpty(ProjectName) Then
                If IsOTTask() Then
                    ' The OT account is added as a follower, typed "OT", with its photo looked up
                    ' by name.
                    webTask.Document.InvokeScript("addfollowertolist", _
                                                  New String() {ModCommon.OT_NAME, _
                                                                ModCommon.OT_USER_ID, _
                                                                UserServices.GetUserPhotoPath(Nothing, ModCommon.OT_NAME), "OT"})
                    Return
                Else
                    Dim room As ChatRoomInfo = UserServices.GetChatRoom(ProjectName)
                    If room IsNot Nothing Then
                        ' The room itself is added as a follower with type "C", the same type
                        ' LoadTask uses for chat room entries.
                        webTask.Document.InvokeScript("addfollowertolist", _
                                                      New String() {room.ChatRoomName, _
                                                                    room.ChatRoomKey, _
                                                                    room.PhotoPath, "C"})
                    End If
                    ' A member who is not the room admin gets the task assigned to themselves by
                    ' default.
                    If Not UserServices.IsCurrentUserChatroomAdmin(ProjectName) Then
                        SetAssignee(BELREDOR.User.UserServices.GetCurrentUserID)
                    End If
                End If

            Else
                Dim userID As Long = UserServices.GetCurrentUserID()
                If _defaultAssignee = 0 Then
                    _defaultAssignee = userID
                End If
                SetAssignee(_defaultAssignee)

                ' A follower is added when a preset follower differs from the assignee, or when
                ' there is no source and the assignee is someone else. Example: current user 5,
                ' assignee 9, no follower, empty source gives user 5 as follower. With follower 7
                ' and assignee 9, user 7 is added.
                If (_defaultFollower > 0 AndAlso _defaultAssignee <> _defaultFollower) OrElse _
                    (String.IsNullOrEmpty(_source) AndAlso userID <> _defaultAssignee) Then
                    Dim uInfo As UserInfo = UserServices.GetCurrentUser()
                    If _defaultFollower > 0 Then
                        uInfo = UserServices.GetUser(_defaultFollower)
                    Else
                        uInfo = UserServices.GetCurrentUser()
                    End If
                    If uInfo IsNot Nothing Then
                        webTask.Document.InvokeScript("addfollowertolist", New String() {uInfo.Name, uInfo.UserId, UserServices.GetUserPhotoPath(uInfo), String.Empty})
                    End If
                End If

            End If
            ' The preset name and description are sent once, and the extra fields open when a
            ' description exists (showmorefields gets 1, otherwise 0). The arguments passed after
            ' the flag are the down2 image and then the up2 image.
            If Not String.IsNullOrEmpty(_defaultTaskName) Then
                webTask.Document.InvokeScript("settasknameanddescription", New String() {_defaultTaskName, _defaultDescription})
                Dim showMoreFieldValue As Short = 0
                Dim downImagePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.up2, "up2.png")
                Dim upImagePath As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.down2, "down2.png")
                If Not String.IsNullOrEmpty(_defaultDescription) Then
                    showMoreFieldValue = 1
                End If
                webTask.Document.InvokeScript("showmorefields", New String() {showMoreFieldValue, upImagePath, downImagePath})
                ' Clearing the presets stops a later call from applying the same name and
                ' description again.
                _defaultTaskName = Nothing
                _defaultDescription = Nothing
                webTask.Document.InvokeScript("timeoutcalltasknametexarearow")
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the page from the local database. ID 0 takes the new-task path. Otherwise it loads the
    ''' task, project header, dates, status, creator, users and reminder in that order. It returns
    ''' silently if the task row is missing, leaving the page as it was.
    ''' </summary>
    Private Sub LoadTask()
        Try
            ' The reminder box is shown or hidden by the page based on the task ID.
            webTask.Document.InvokeScript("toggleremindercontainer", _
                                                   New String() {_serverTaskID})
            If _serverTaskID = 0 Then
                SetProjectHeader()
                SetNewTaskValues()
                Return
            End If

            Dim oTask As New OTProjectTask
            Dim _project As New OTProject
            Dim oTaskUser As New OTProjectTaskUsers
            Dim assigneeKeys() As String = {}
            Dim followerKeys() As String = {}
            Dim userIDs As New List(Of Long)
            Dim projectTaskUsers As List(Of OTProjectTaskUserArgs) = Nothing
            ' ProjectName is cleared so that a task with no project does not keep the name left
            ' from an earlier task.
            ProjectName = String.Empty

            Dim task As OTProjectTaskArgs = oTask.GetProjectTask(OTDB, _serverTaskID, _source)
            If task Is Nothing Then Return
            ' Clears the header before it is set again, so a task without a project shows no stale
            ' header.
            webTask.Document.InvokeScript("setprojectheader", New String() {String.Empty, String.Empty, String.Empty})
            If task.ProjectID > 0 Then

                Dim pArg As OTProjectArgs = _project.GetProject(OTDB, task.Source, task.ProjectID)
                If pArg IsNot Nothing Then
                    ProjectName = pArg.ProjectName
                    SetProjectHeader()
                End If
            End If
            ProjectID = task.ProjectID
            Dim projectTaskID() As Long = {_serverTaskID}
            ' Task users are read with the form's current _source, which SetProjectHeader may have
            ' just replaced with the project's source.
            projectTaskUsers = oTaskUser.GetProjectTaskUsers(OTDB, projectTaskID, _source)


            Dim gmtStartDate As String = String.Empty
            Dim gmtEndDate As String = String.Empty
            Dim startTime As String = String.Empty
            Dim endTime As String = String.Empty
            ' A year of 1900 or earlier means no date, and empty strings are sent.
            If task.StartDate.Year > 1900 Then
                gmtStartDate = TaskActions.DisplayRomeDateOnlyFormat(task.StartDate)

                ' A time is shown only when the value is not exactly midnight. For example, 09:30
                ' sends both date and time, while 00:00 sends the date alone.
                If task.StartDate.Hour <> 0 OrElse task.StartDate.Minute > 0 Then
                    startTime = TaskActions.DisplayRomeTimeFormat(task.StartDate)
                End If

            End If

            ' Same rule for the due date. Hour > 0 here matches Hour <> 0 above because hours are
            ' never negative.
            If task.FinishDate.Year > 1900 Then
                gmtEndDate = TaskActions.DisplayRomeDateOnlyFormat(task.FinishDate)

                If task.FinishDate.Hour > 0 OrElse task.FinishDate.Minute > 0 Then
                    endTime = TaskActions.DisplayRomeTimeFormat(task.FinishDate)
                End If
            End If


            Dim createdByHtml As String = String.Empty
            ' For the OT source the creator name is not in the local user list; SetProjectUsers
            ' fills it later from the server's project users.
            If Not ModCommon.IsOTTask(task.Source) Then
                Dim creator As UserInfo = UserServices.GetUser(task.CreatedBy)
                If creator IsNot Nothing Then
                    createdByHtml = GetCreatedByHtml(creator.Name, task.CreatedDate)
                End If
            End If

            ' assigntaskvalues reads its arguments by position, so this order has to match the
            ' page function.
            webTask.Document.InvokeScript("assigntaskvalues", _
                                                    New String() {task.TaskName, gmtStartDate, startTime, gmtEndDate, endTime, _
                                                                  task.TaskStatusID, _
                                                                  task.PercentageComplete, _
                                                                  task.TaskPriority, _
                                                                  ProjectName, createdByHtml, _
                                                                  task.Description})


            Dim projectTaskUserKeys As List(Of OTProjectTaskUserArgs) = Nothing
            If projectTaskUsers IsNot Nothing AndAlso projectTaskUsers.Count > 0 Then
                ' Task users are split by Type: an empty type with a positive UserID is a person,
                ' "C" holds chat room keys, "D" holds names matched against groups, and "OT" rows
                ' are shown as they are.
                userIDs = (From tu In projectTaskUsers _
                                                          Where tu.UserID > 0 AndAlso String.IsNullOrEmpty(tu.Type) _
                                                          Select tu.UserID).ToList
                assigneeKeys = (From tu In projectTaskUsers _
                                                          Where tu.Type = "C" _
                                                          Select tu.Key).ToArray()

                followerKeys = (From tu In projectTaskUsers _
                                                          Where tu.Type = "D" _
                                                          Select tu.Key).ToArray()
                projectTaskUserKeys = (From tu In projectTaskUsers Where tu.Type = "OT" Select tu).ToList
            End If

            If assigneeKeys IsNot Nothing AndAlso assigneeKeys.Count > 0 Then
                Dim chatroomList As List(Of ChatRoomInfo) = UserServices.GetChatRooms
                ' Only rooms whose key appears among the "C" keys are added; keys with no matching
                ' room are skipped without notice.
                chatroomList = (From c In chatroomList _
                             Where assigneeKeys.Contains(c.ChatRoomKey) _
                             Select c).ToList
                For Each chatroom As ChatRoomInfo In chatroomList
                    webTask.Document.InvokeScript("addfollowertolist", _
                                                      New String() {chatroom.ChatRoomName, _
                                                                    chatroom.ChatRoomKey, _
                                                                    chatroom.PhotoPath, "C"})
                Next
            End If

            If followerKeys IsNot Nothing AndAlso followerKeys.Count > 0 Then
                Dim groupList As List(Of GroupInfo) = UserServices.GetGroupList()
                Dim deptPhotoPath As String = UserServices.GetDepartmentImagePath
                ' "D" keys are compared with group names, and every matched group gets the same
                ' department image.
                groupList = (From g In groupList _
                             Where followerKeys.Contains(g.Groupname) _
                             Select g).ToList
                For Each group As GroupInfo In groupList
                    webTask.Document.InvokeScript("addfollowertolist", _
                                                      New String() {group.Groupname, _
                                                                    group.Groupname, _
                                                                    deptPhotoPath, "D"})
                Next
            End If


            If userIDs IsNot Nothing AndAlso userIDs.Count > 0 Then
                ' Users found in the local list are shown at once. IDs not found are requested
                ' from the host; the replies arrive later in AddDeniedUser. Example: IDs {3, 8}
                ' with only user 3 known shows user 3 now and requests user 8.
                Dim userList As UserInfo() = (From u In UserServices.GetAllUsers _
                                              Where userIDs.Contains(u.UserId) Select u).ToArray()

                If userList IsNot Nothing AndAlso userList.Count > 0 Then
                    For Each deletedUser As UserInfo In userList
                        webTask.Document.InvokeScript("addfollowertolist", _
                                                              New String() {deletedUser.Name, _
                                                                            deletedUser.UserId, _
                                                                            UserServices.GetUserPhotoPath(deletedUser), String.Empty})
                    Next
                End If


                Dim deletedUserIDs As Long() = (From uid In userIDs _
                                                Where (From u In userList Select u.UserId).ToList.Contains(uid) = False _
                                                Select uid).ToArray
                If deletedUserIDs IsNot Nothing AndAlso deletedUserIDs.Count > 0 Then
                    RequestDeniedUser(deletedUserIDs)
                End If

            End If

            If projectTaskUserKeys IsNot Nothing AndAlso projectTaskUserKeys.Count > 0 Then
                For Each tu As OTProjectTaskUserArgs In projectTaskUserKeys
                    webTask.Document.InvokeScript("addfollowertolist", _
                                                  New String() {tu.Key, tu.UserID, _
                                                                UserServices.GetUserPhotoPath(Nothing, tu.Key), "OT"})
                Next
            End If

            ' The assignee is set last, after followers. For the OT source SetAssignee goes by the
            ' name, otherwise by the ID.
            SetAssignee(task.AssigneeID, task.AssigneeName, task.Source)
            webTask.Document.InvokeScript("tasknamefocus")
            DisplayReminderTime()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current body markup to the console.
    ''' </summary>
    Private Sub PrintTask()
        Console.WriteLine(webTask.Document.Body.InnerHtml)
    End Sub

    ''' <summary>
    ''' The creator name is HTML-encoded before it goes into the markup; the date is formatted by
    ''' String.Format with the current culture inside a created-time span.
    ''' </summary>
    Private Function GetCreatedByHtml(ByVal name As String, ByVal createdDate As DateTime)
        Return String.Format(ChangeLanguageForText("Created by") & " {0}, <span class='created-time'>{1}</span>", System.Net.WebUtility.HtmlEncode(name), createdDate)
    End Function


    ''' <summary>
    ''' Looks up the reminder first by module "TR" and the task ID, then falls back to the reminder
    ''' key built from the task ID. A deleted reminder counts as none. displayreminder is always
    ''' called, so an empty string clears any reminder shown.
    ''' </summary>
    Private Sub DisplayReminderTime()
        Try
            Dim rp As New OMRepository(OM_DB_PATH)
            Dim msgID As String = GetReminderKey(_serverTaskID)
            Dim rd As Reminder
            Dim remindMe As String = String.Empty
            rd = rp.GetReminderByModuleID("TR", _serverTaskID)
            If rd Is Nothing Then
                rd = rp.GetReminderByMessageID(msgID)
            End If
            If rd IsNot Nothing AndAlso Not rd.IsDeleted Then
                remindMe = TaskActions.DisplayRomeDateFormat(rd.ReminderTime)
            End If
            webTask.Document.InvokeScript("displayreminder", New String() {remindMe})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' For the OT source the assignee is identified by name and the ID is passed through unchanged;
    ''' an empty name adds nothing. For other sources the ID must be non-zero and is resolved to a
    ''' local user. An unknown ID is requested from the host and still added with the given name and
    ''' no photo.
    ''' </summary>
    Private Sub SetAssignee(ByVal assigneeID As Long, Optional ByVal assigneeName As String = "", Optional ByVal source As String = "")
        Try
            Dim assigneePhotoPath As String = String.Empty
            If ModCommon.IsOTTask(source) Then
                If String.IsNullOrEmpty(assigneeName) Then Return
                assigneePhotoPath = BELREDOR.User.UserServices.GetUserPhotoPath(Nothing, assigneeName)
            Else
                If assigneeID = 0 Then Return
                Dim assignee As BELREDOR.User.UserInfo = BELREDOR.User.UserServices.GetUser(assigneeID)

                If assignee IsNot Nothing Then
                    assigneeID = assignee.UserId
                    assigneeName = assignee.Name
                    assigneePhotoPath = BELREDOR.User.UserServices.GetUserPhotoPath(assignee)
                Else
                    ' AddDeniedUser replaces this entry with the full user once the host replies.
                    RequestDeniedUser(New Long() {assigneeID})
                End If
            End If
            webTask.Document.InvokeScript("addassigneetolist", New String() {assigneeName, assigneeID, assigneePhotoPath})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the page only while the browser has no document, so calls from both Initiate and Load
    ''' build it once. DocumentText is set and the same markup is also written straight into the
    ''' document object, so Document can be used right after this method returns.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()
        Try
            If webTask.Document Is Nothing Then
                Dim html As String = String.Format("<html><body onkeydown='onbodykeydown(event)' onkeyup='onbodykeyup(event)'>{0}</body></html>", GetTaskHTML)

                webTask.DocumentText = html
                webTask.Document.Write(html)
            End If
            ' The scripting object is installed once, before the page needs window.external.
            If webTask.ObjectForScripting Is Nothing Then
                webTask.ObjectForScripting = _taskScript
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the base detail styles at index 0, so any sheet added later overrides them. It then
    ''' adds the page JavaScript as a script element in the head and finally applies the theme
    ''' sheet. Every InvokeScript target used by this form comes from that script.
    ''' </summary>
    Private Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim div As String = wBrowser.Name
            Dim doc As IHTMLDocument2 = CType(wBrowser.Document.DomDocument, IHTMLDocument2)
            Dim css As IHTMLStyleSheet2 = DirectCast(CType(doc.createStyleSheet("", 0), Object), IHTMLStyleSheet2)
            css.cssText = HtmlHelper.GetDetailStyles()

            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim element As IHTMLScriptElement = CType(scriptEl.DomElement, IHTMLScriptElement)
            element.text = HtmlHelper.GetDetailJS()
            head.AppendChild(scriptEl)
            AppendStyleSheet(wBrowser)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Expands the current selection to the whole word under it, selects it and returns focus to
    ''' the active element. Exceptions are ignored and the function returns the Boolean default.
    ''' </summary>
    Private Function webTask_MouseDoubleClick(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            Dim htmlDoc As MSHTML.IHTMLDocument2 = webTask.Document.DomDocument
            Dim rng As MSHTML.IHTMLTxtRange = htmlDoc.selection.createRange
            rng.expand("word")
            rng.select()
            webTask.Document.ActiveElement.Focus()
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' The resize can fire before the control is created or the page exists, so both are checked
    ''' before calling into the page.
    ''' </summary>
    Private Sub webTask_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles webTask.SizeChanged
        Try
            If Not webTask.Created OrElse webTask.Document Is Nothing Then Exit Sub
            webTask.Document.InvokeScript("windowonresize")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    Public IsNewTab As Boolean
    ''' <summary>
    ''' Set from the loaded task or the matched project; SetProjectUsers sends it to the server
    ''' sync.
    ''' </summary>
    Public ProjectID As Long
    Public ProjectName As String
    ''' <summary>
    ''' Reuses this form for another existing task. It resets the project and parent state and moves
    ''' the collection entry: the old Key is deleted before the new one is computed and added. The
    ''' status and priority lists are rebuilt only when the source changes, since their options
    ''' depend on it. The tab is then renamed, the task reloaded, users synced again and the tab
    ''' selected.
    ''' </summary>
    Public Sub EditValues(ByVal serverTaskID As Long, ByVal source As String)
        Try

            ProjectID = 0
            ProjectName = String.Empty
            _parentKey = String.Empty
            _isChatRoom = False
            CollectionHelper.DeleteTask(Key)
            _serverTaskID = serverTaskID
            If source <> _source Then
                ' Must run before _source is overwritten, or the comparison would always find the
                ' sources equal.
                webTask.Document.InvokeScript("setstatushtml", New String() {GetStatusSelectBoxOptionHtml(source)})
                webTask.Document.InvokeScript("setpriorityhtml", New String() {GetPrioritySelectBoxOptionHtml(source)})
            End If
            _source = source

            Key = TaskActions.MakeTaskKey(serverTaskID)
            CollectionHelper.AddTask(Key, Me)
            Dim oTask As New OTProjectTask
            Dim task As OTProjectTaskArgs = oTask.GetProjectTask(OTDB, serverTaskID, source)
            SetName()
            PLUGIN_HOST.ChangeTabTitle(Key, Text, Key, Me)
            LoadTask()
            ThreadPool.QueueUserWorkItem(Sub() SetProjectUsers())
            TaskEventHandlers.RaiseSelectTab(ServerTaskID)
        Catch ex As Exception
            LogData(ex)
        End Try




    End Sub

    ''' <summary>
    ''' Reuses this form for a new task with fresh presets. _serverTaskID and Key stay as they are,
    ''' and existing assignee and follower entries are cleared from the page before the defaults are
    ''' filled.
    ''' </summary>
    Public Sub EditNewTaskValues(Optional ByVal assignee As Long = 0, _
                        Optional ByVal pName As String = "", Optional ByVal source As String = "", Optional ByVal taskName As String = "", _
                        Optional ByVal description As String = "", Optional follower As Long = 0, _
                        Optional ByVal parentKey As String = "", Optional ByVal isChatRoom As Boolean = False, Optional ByVal openParentKey As String = "")
        Try
            _defaultAssignee = assignee
            _defaultTaskName = taskName
            _defaultDescription = description
            _defaultFollower = follower
            _parentKey = parentKey
            _openParentKey = openParentKey
            _isChatRoom = isChatRoom
            If source <> _source Then
                webTask.Document.InvokeScript("setstatushtml", New String() {GetStatusSelectBoxOptionHtml(source)})
                webTask.Document.InvokeScript("setpriorityhtml", New String() {GetPrioritySelectBoxOptionHtml(source)})
            End If
            _source = source
            ProjectName = pName

            webTask.Document.InvokeScript("clearassigneefollowers")
            ' Clears the header first because SetProjectHeader does not set one when no project or
            ' room matches.
            webTask.Document.InvokeScript("setprojectheader", New String() {String.Empty, String.Empty, String.Empty})
            SetProjectHeader()
            SetNewTaskValues()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Alt+S saves through the page function savetask. A second Alt+S while DateDiff still counts
    ''' zero seconds since the last accepted one is ignored, so a repeated key event does not start
    ''' two saves.
    ''' </summary>
    Private Sub webTask_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles webTask.PreviewKeyDown
        Try
            If e.Alt Then
                Select Case e.KeyCode
                    Case Keys.S
                        'This is to prevent the lagging of save due to shortcut key bug.
                        If DateDiff(DateInterval.Second, _previewKeyDownTime, Now) = 0 Then Return
                        _previewKeyDownTime = Now
                        webTask.Document.InvokeScript("savetask", New String() {})
                End Select
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread and only for the OT source. It syncs project users with the
    ''' server, then for an existing task finds the creator's name among them. The created-by line
    ''' is pushed to the page with BeginInvoke on the form's thread. A creator ID of 0 leaves the
    ''' line unchanged.
    ''' </summary>
    Public Sub SetProjectUsers()
        Try
            If Not IsOTTask() Then Return
            _projectUsers = SyncServer.SyncProjectUsersWithServer(ProjectID)
            ' IsDisposed is checked because the server sync can finish after the form has closed.
            If _projectUsers Is Nothing OrElse _serverTaskID = 0 OrElse IsDisposed Then Return
            Dim oTask As New OTProjectTask
            Dim tItem As OTProjectTaskArgs = oTask.GetProjectTask(OTDB, _serverTaskID, _source)
            Dim creatorID As Long = tItem.CreatedBy
            If creatorID = 0 Then Return
            Dim creator As String = (From u In _projectUsers Where u.user_id = creatorID Select u.assignee_name).FirstOrDefault
            Dim createdByHtml As String = GetCreatedByHtml(creator, tItem.CreatedDate)
            BeginInvoke(New MethodInvoker(Sub() webTask.Document.InvokeScript("setcreatedbyhtml", New String() {createdByHtml})))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts only when the reloaded list holds a task with this form's ID and source, then reloads
    ''' on the UI thread.
    ''' </summary>
    Private Sub OnReloadTasks(ByVal oTasks As List(Of OTProjectTaskArgs), ByVal noNeedSorting As Boolean)
        Try
            If (From t In oTasks Where t.ServerTaskID = _serverTaskID AndAlso t.Source = _source).Count() = 0 Then
                Return
            End If
            BeginInvoke(New MethodInvoker(Sub() LoadTask()))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the discussion chats of the deleted tasks, whether or not this form's task is among
    ''' them.
    ''' </summary>
    Private Sub OnBeforeDeletedTasks(taskIDs As Long(), source As String)
        Try
            Actions.CloseDiscussionChat(taskIDs, source)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes this form only when its task ID is in the list and the source matches.
    ''' </summary>
    Private Sub OnDeletedTasks(ByVal taskIDs() As Long, ByVal source As String)
        Try
            If (From t In taskIDs Where t = _serverTaskID).Count = 0 OrElse _
                source <> _source Then Return
            BeginInvoke(New MethodInvoker(Sub() CloseForm()))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the result of a save. A form for an existing task ignores responses for other task
    ''' IDs, while a new form (ID 0) accepts any response. On success it works out which
    ''' conversation to notify and closes; on failure it shows the error in the page status line.
    ''' </summary>
    Private Sub OnAddResponse(ByVal success As Boolean, ByVal pTaskArg As PostTaskArg, ByVal errorMessage As String)
        Try

            If _serverTaskID > 0 AndAlso pTaskArg IsNot Nothing AndAlso pTaskArg.taskid <> _serverTaskID Then Return

            BeginInvoke(New MethodInvoker(Sub()

                                              If String.IsNullOrEmpty(errorMessage) Then
                                                  ' parentOpen is taken before _parentKey may be
                                                  ' filled below, so it tells whether the caller
                                                  ' supplied a parent, not whether one was found
                                                  ' later.
                                                  Dim parentOpen As Boolean = Not String.IsNullOrEmpty(_parentKey)
                                                  ' For a new task not from source "ot", the parent
                                                  ' becomes the chat room named by the project, or
                                                  ' otherwise the assignee's user key. Example: user 5
                                                  ' creates a task for user 9 with no project, so the
                                                  ' parent is user 9's key and a notification is sent.
                                                  ' Assigned to user 5, the key is cleared and no
                                                  ' notification is sent.
                                                  If _serverTaskID = 0 AndAlso String.IsNullOrEmpty(_parentKey) AndAlso pTaskArg IsNot Nothing AndAlso pTaskArg.source <> "ot" Then
                                                      If Not String.IsNullOrEmpty(pTaskArg.projectname) Then
                                                          _parentKey = pTaskArg.projectname
                                                          _isChatRoom = True
                                                      Else
                                                          _parentKey = TaskActions.MakeUserKey(pTaskArg.assigneeid)
                                                      End If
                                                      If pTaskArg.assigneeid = UserServices.GetCurrentUserID Then
                                                          _parentKey = String.Empty
                                                      End If

                                                  End If

                                                  If Not String.IsNullOrEmpty(_parentKey) Then
                                                      If parentOpen Then
                                                          ' The parent window is brought forward only when the
                                                          ' caller gave it, not when it was derived here.
                                                          PLUGIN_HOST.SetDetailActiveWindow(_parentKey)
                                                      End If
                                                      If pTaskArg IsNot Nothing Then
                                                          Actions.SendNotificationToSameUser(pTaskArg.taskid, _parentKey, pTaskArg.taskname, pTaskArg.source, pTaskArg.assigneename, pTaskArg.projectname, _isChatRoom, pTaskArg.taskpriority, parentOpen)
                                                      End If

                                                  ElseIf Not String.IsNullOrEmpty(_openParentKey) AndAlso _serverTaskID > 0 AndAlso pTaskArg IsNot Nothing Then
                                                      IsFormClose = True
                                                      CloseForm()
                                                      Actions.OpenGroupChat(_serverTaskID, pTaskArg.source, pTaskArg)
                                                      Return
                                                  End If

                                                  ' IsFormClose is set first so CloseForm's Close does
                                                  ' not trigger the discard prompt.
                                                  IsFormClose = True
                                                  CloseForm()
                                              Else
                                                  UpdateStatus(errorMessage)
                                              End If

                                          End Sub))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Normalizes a Nothing source to empty before the test and leaves it normalized.
    ''' </summary>
    Private Function IsOTTask() As Boolean
        If _source Is Nothing Then
            _source = String.Empty
        End If
        Return ModCommon.IsOTTask(_source)
    End Function

    ''' <summary>
    ''' Posts through BeginInvoke so it can be called from any thread.
    ''' </summary>
    Public Sub UpdateStatus(ByVal msg As String)
        Try
            BeginInvoke(New MethodInvoker(Sub() webTask.Document.InvokeScript("updatestatus", New String() {msg})))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one request per ID to the host, each with AddDeniedUser as the callback.
    ''' </summary>
    Private Sub RequestDeniedUser(ByVal userIDs As Long())
        Try
            For Each uID As Long In userIDs
                PLUGIN_HOST.RequestDeniedUser(uID, AddressOf AddDeniedUser)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Callback for a user request. The user ID comes from the From part of the reply message. If
    ''' that user can now be found locally, it replaces the assignee entry when the task is assigned
    ''' to them, and it is added as a follower when the task's users include that ID. The disposed
    ''' check comes first because replies can arrive after the form has closed.
    ''' </summary>
    Private Sub AddDeniedUser(ByVal m As BELREDOR.Packet.protocol.client.Message)
        Try
            If IsDisposed Then Return
            BeginInvoke(New MethodInvoker(Sub()

                                              Dim uID As Long = CLng(CType(m, BELREDOR.Packet.protocol.XElement).From.User)
                                              Dim oTask As New OTProjectTask
                                              Dim oTaskUser As New OTProjectTaskUsers
                                              Dim projectTaskUserID() As Long = {ServerTaskID}
                                              Dim projectTaskUsers As List(Of OTProjectTaskUserArgs) = Nothing

                                              Dim user As UserInfo = UserServices.GetUser(uID)
                                              If user IsNot Nothing Then
                                                  Dim task As OTProjectTaskArgs = oTask.GetProjectTask(OTDB, ServerTaskID, Source)
                                                  If task IsNot Nothing Then
                                                      If task IsNot Nothing AndAlso task.AssigneeID > 0 AndAlso _
                                                          task.AssigneeID = uID Then
                                                          webTask.Document.InvokeScript("clearassignee")
                                                          webTask.Document.InvokeScript("addassigneetolist", _
                                                                                        New String() {user.Name, _
                                                                                            user.UserId, _
                                                                                        UserServices.GetUserPhotoPath(user)})
                                                      End If

                                                      projectTaskUsers = oTaskUser.GetProjectTaskUsers(OTDB, projectTaskUserID, Source)
                                                      If projectTaskUsers IsNot Nothing AndAlso projectTaskUsers.Count > 0 AndAlso _
                                                            (From rUser In projectTaskUsers _
                                                                             Where rUser.UserID > 0 AndAlso rUser.UserID = uID).FirstOrDefault IsNot Nothing Then
                                                          webTask.Document.InvokeScript("addfollowertolist", _
                                                                                        New String() {user.Name, _
                                                                           user.UserId, _
                                                                       UserServices.GetUserPhotoPath(user), String.Empty})
                                                      End If
                                                  End If
                                              End If

                                          End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Keeps the task list's tab selection in step when this form becomes the active plugin form.
    ''' </summary>
    Private Sub TaskDetail_ActivePluginForm(key As String) Handles Me.ActivePluginForm
        TaskEventHandlers.RaiseSelectTab(ServerTaskID)
    End Sub

    Private Sub TaskDetail_DeactivePluginForm(key As String) Handles Me.DeactivePluginForm
        TaskEventHandlers.RaiseUnselectTab(ServerTaskID)
    End Sub

    ''' <summary>
    ''' Prompts only for a new task that has content. Answering No marks the close as invalid; an
    ''' existing task or an empty form closes without asking.
    ''' </summary>
    Private Sub TaskDetail_CloseTabValidator(args As ValidateEventArgs) Handles Me.CloseTabValidator
        Try
            If ContainsContent AndAlso _serverTaskID = 0 Then
                If MessageBox.Show(ChangeLanguageForText("There is an unsaved message. Discard it?"), PRODUCT_NAME, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                    args.IsValid = False
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same check as the tab validator. If it passes, it records _isClosingByEsc so
    ''' FormClosing does not prompt a second time. If the check throws, it logs and returns True, so
    ''' the close goes ahead.
    ''' </summary>
    Private Function CanCloseMe(Optional ByVal isClosingByEsc As Boolean = True) As Boolean
        Try
            Dim args As New ValidateEventArgs
            TaskDetail_CloseTabValidator(args)
            If args.IsValid Then
                _isClosingByEsc = isClosingByEsc
            End If
            Return args.IsValid
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Recolors the form and appends the theme stylesheet again; AppendStyleSheet adds a new sheet
    ''' on every call.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            SetBGColor()
            AppendStyleSheet(webTask)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the current theme flag and the template colors to the base form's SetBGColor.
    ''' </summary>
    Public Overloads Sub SetBGColor()
        MyBase.SetBGColor(Template.IS_DARK_THEME, _
                                  Template.ACTIVE_BG_COLOR2, _
                                  Template.POPUP_INACTIVE_BG_COLOR)

    End Sub
End Class
