' Builds the HTML fragments for the task list's embedded browser and handles the calls and events
' that drive that browser. The Get*Html functions produce markup strings: the sign-in panel, the
' header menu, the "show more" loader and the per-task status and right-side blocks. Images are
' inlined through HtmlHelper and labels pass through ChangeLanguageForText. The Subs turn host
' callbacks and page clicks into state changes on TaskKey, TaskMode, _pageIndex, _assignee and
' _searchVal, then call LoadTask or InvokeScript on webTask. Callbacks that may arrive off the UI
' thread are marshalled with BeginInvoke before they touch the page.
Imports BELREDOR.Common
Imports BELREDOR.Common.Func
Imports BELREDOR.User

Partial Public Class TaskList
  Inherits BELREDOR.Plugin.List

  ''' <summary>
  ''' Returns the hidden login-container markup. The page shows it by script, and its Sign in and
  ''' Cancel buttons call signin() and showtaskscreen().
  ''' </summary>
  Private Function GetLoginHtml() As String
    ' Both the image resource and its file name come as a pair of variants, and the ModCommon
    ' template helpers pick which variant is used.
    Dim sLoad As String = HtmlHelper.EmbedImageToSourcePath(ModCommon.GetResourceImage("load_20", "load_20_2"), ModCommon.GetTemplateValue("load_20.gif", "load_20_2.gif"))
    Dim sBackLeft As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_back3, "arrow_back3.png")
    ' The XElement only collects text. Markup goes in as CDATA and values go in as plain strings,
    ' and Value at the end returns all of it joined, unescaped, without ever serialising the
    ' element.
    Dim xHtml As XElement = <html></html>
    xHtml.Add(New XCData("
<div id=""login-container"" class=""login-container"" style=""display:none"">
  <div class=""tasktitle""><img class=""back"" src="""))
    xHtml.Add(sBackLeft)
    xHtml.Add(New XCData(""" onclick=""javascript:showtaskscreen();""  onmouseover=""javascript:mouseoverarrowbackimage(this);""  onmouseout=""javascript:mouseoutarrowbackimage(this);"" />"))
    ' The translated title is added as text right after the back-arrow img tag, so it sits inside
    ' the tasktitle div.
    xHtml.Add(ModCommon.ChangeLanguageForText("Output Time Sign in"))
    xHtml.Add(New XCData("</div>
  <div class=""row left-color""><input type=""text"" placeholder=""User Name"" id=""uname"" required onkeypress=""javascript:onloginkeypress(this, event);"" value="""" /></div>
  <div class=""row left-color"">
    <input type=""password"" placeholder=""Password"" id=""passw"" required onkeypress=""javascript:onloginkeypress(this, event);"" value="""" />
  </div>
  <div class=""botton-row"">
    <img id=""load"" class=""load"" src="""))
    ' The loader image's data source is spliced into the open src attribute of the img with id
    ' "load".
    xHtml.Add(sLoad)
    xHtml.Add(New XCData(""" />
    <button id=""btnsignin"" type=""submit"" onclick=""javascript: signin();"">"))
    xHtml.Add(ModCommon.ChangeLanguageForText("Sign in"))
    xHtml.Add(New XCData("</button>
    <button id=""btncancel"" class=""alert"" onclick=""javascript: showtaskscreen();"" type=""submit"">"))
    xHtml.Add(ModCommon.ChangeLanguageForText("Cancel"))
    xHtml.Add(New XCData("</button>
  </div><br />
  <div class=""status-row""><span id=""status"" class=""alert""></span></div>
</div>
             "))
    ' Value concatenates the text of every child node in the order added. The result is the raw
    ' HTML, with no surrounding html tag.
    Return xHtml.Value
  End Function

  ''' <summary>
  ''' Returns the "show more" row plus the New Task tile. If an exception occurs it is logged and
  ''' the function returns Nothing.
  ''' </summary>
  Private Function GetMoreTaskLoaderHtml() As String
    Try

      Dim sAdd2Blue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add2_blue, "add2_blue.png")
      Dim sAdd2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add2, "add2.png")
      Dim sMore As String = ModCommon.PLUGIN_HOST.GetEmbedImageToSourcePath("more2_18", "more2_18_g", "more2_18.png", "more2_18_g.png")
      Dim sLoad As String = ModCommon.PLUGIN_HOST.GetEmbedImageToSourcePath("dots_loading", "dots_loading_g3", "dots_loading.gif", "dots_loading_g3.gif")
      ' Placeholder {0} is the "more" icon, {1} is the dots loader and {2} is the translated
      ' tooltip. Clicking the icon calls ShowMoreTask on the page's window.external host object.
      Dim sHtml = String.Format("<div id='previous_message' class='previous_message'><img class='load' src=""{1}"" /><img class='info' onclick='window.external.ShowMoreTask();' title='{2}' src=""{0}"" /></div><div class='sep'></div>", sMore, sLoad, ChangeLanguageForText("Show More Task"))
      ' The translated "New Task" text is used twice, once in the tooltip with an Alt+N hint and
      ' once as the tile label.
      sHtml &= String.Format("<div class='add-task-wrap'><div title='{0} Alt+N' class='add-task-icon' onclick='javascript: opentask(0);'><span class='add-task-plus'>+</span><span class='add-task-label'>{0}</span></div></div>", ChangeLanguageForText("New Task"))
      Return sHtml
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Builds the header: the menu bar, the settings popover, the title and a search panel that
  ''' starts hidden. It has no declared return type, so the string comes back as Object, and it
  ''' returns Nothing after logging an exception.
  ''' </summary>
  Private Function GetHeaderHtml()
    Try
      Dim sAdd2Blue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add2_blue, "add2_blue.png")
      Dim sAdd2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.add2, "add2.png")
      Dim sSearch2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.search2_1, "search4.png")
      Dim sSearch2Blue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.search2_blue, "search4b.png")
      Dim sTaskBoard As String = HtmlHelper.EmbedImageToSourcePath(Func.GetResourceImage(My.Resources.task_board, My.Resources.task_grey), Func.GetTemplateValue("task_board.png", "task1g.png"))
      Dim sTaskBoardBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.task_blue, "task1b.png")
      Dim sClose As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closes, "closegc.png")
      Dim sClose2 As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc1, "closegc1.png")
      Dim sInboxArrow As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.inbox_arrow, "inbox_arrow.png")
      Dim sBackLeft As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_back3, "arrow_back3.png")
      Dim sDotVer As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.dot_vertical, "dot_vertical.png")
      Dim sDotVerBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.dot_v_b, "dot_vertical_blue.png")
      Dim sOutputTimeLogo As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.ot_20_g, "ot_20_g.png")
      Dim sRefresh As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.refresh, "refresh.png")
      Dim sRefreshBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.refresh_blue, "refresh_blue.png")

      Dim sWorkflow As String = HtmlHelper.EmbedImageToSourcePath(Func.GetResourceImage(My.Resources.workflow, My.Resources.workflow_grey), Func.GetTemplateValue("workflow.png", "workflow_grey.png"))
      Dim sWorkflowBlue As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.workflow_blue, "workflow_blue.png")

      ' sDisplay is written into the task-settings div's style attribute. Because it stays empty,
      ' that div keeps its stylesheet display.
      Dim sDisplay As String = String.Empty
      Dim sWFDisplay As String = String.Empty
      ' When the host reports workflow as disabled, the workflow menu item gets an inline
      ' display:none. It is still emitted, so script can find it by id.
      If Not PLUGIN_HOST.IsWorkflowEnabled Then
        sWFDisplay = "style='display:none;'"
      End If

      Dim xHtml As XElement = <html></html>
      xHtml.Add(New XCData("
     <ul class='task-menu'>
      <li id='liclosesearch' class='close-search right-nopadding' style='display:none'><img onclick=""javascript: togglesearchtask('c');"" src="""))
      xHtml.Add(sBackLeft)
      xHtml.Add(New XCData(" ""/></li>
      <li id='liaddtask' class='right-nopadding'><img title='"))
      xHtml.Add(ChangeLanguageForText("New Task"))
      ' Each hover pair passes the blue image on mouseover and the normal image on mouseout, and
      ' the normal image is also the initial src.
      xHtml.Add(New XCData(" Alt+N'  onmouseover='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sAdd2Blue)
      xHtml.Add(New XCData(""");'  onmouseout ='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sAdd2)
      xHtml.Add(New XCData(""");'  onclick=""javascript: opentask(0);"" src="""))
      xHtml.Add(sAdd2)
      xHtml.Add(New XCData(" ""/></li>
      <li class='searchtask nopadding' id='searchtask'><img id='searchimg' title='"))
      xHtml.Add(ChangeLanguageForText("Search Task"))
      xHtml.Add(New XCData("' onmouseover='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sSearch2Blue)
      xHtml.Add(New XCData(""");' onmouseout ='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sSearch2)
      xHtml.Add(New XCData(""");' onclick=""javascript: togglesearchtask('t');"" src="""))
      xHtml.Add(sSearch2)
      xHtml.Add(New XCData(" ""/></li>
      <li class=""task-menu-selected"" id=""lismenu"" style='display:inline-block;' onclick='javascript: togglecontextmenu(""menus"", 14);'>
        <span class=""menu-name"">"))
      xHtml.Add(ChangeLanguageForText("My"))
      xHtml.Add(New XCData("</span>
        <img class=""menu-arrow"" src="""))
      xHtml.Add(sInboxArrow)
      ' The popover list is empty in the markup, so any menu entries must come from script.
      xHtml.Add(New XCData(""" />

          <div class=""popover left"" id=""au_menus"" style=""display: none;"">
            <div class=""popover-content au_menu_popover"">
              <ul class=""popover-list"">
              </ul>
            </div>
          </div>
      </li>
      <li class='taskboard nopadding' id='taskboard'><img id='taskboardimg' title='"))
      xHtml.Add(ChangeLanguageForText("Task Board"))
      xHtml.Add(New XCData("' onmouseover='javascript:mouseoveroutboardimage(this,"""))
      xHtml.Add(sTaskBoardBlue)
      xHtml.Add(New XCData(""");' onmouseout ='javascript:mouseoveroutboardimage(this,"""))
      xHtml.Add(sTaskBoard)
      xHtml.Add(New XCData(""");' onclick=""javascript: window.external.OpenTaskBoard();"" src="""))
      xHtml.Add(sTaskBoard)
      xHtml.Add(New XCData(" ""/></li>
      <li class='taskboard workflow nopadding' id='workflow' "))
      ' The value is inserted between the id attribute and the closing ">", so it is either empty
      ' or a whole style attribute.
      xHtml.Add(sWFDisplay)
      xHtml.Add(New XCData("><img id='workflowimg' title='"))
      xHtml.Add(ChangeLanguageForText("Workflow"))
      xHtml.Add(New XCData("' onmouseover='javascript:mouseoveroutboardimage(this,"""))
      xHtml.Add(sWorkflowBlue)
      xHtml.Add(New XCData(""");' onmouseout ='javascript:mouseoveroutboardimage(this,"""))
      xHtml.Add(sWorkflow)
      xHtml.Add(New XCData(""");' onclick=""javascript: window.external.OpenWorkflow();"" src="""))
      xHtml.Add(sWorkflow)
      xHtml.Add(New XCData(" ""/></li>
     </ul>
     <div class=""task-settings"" style="""))
      xHtml.Add(sDisplay)
      xHtml.Add(New XCData(""">
        <img class=""v3dots"" src="""))
      xHtml.Add(sDotVer)
      xHtml.Add(New XCData(""" onclick='javascript: showsettingsmenu(""settingsmenu"", 27);'  onmouseover='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sDotVerBlue)
      xHtml.Add(New XCData(""");' onmouseout ='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sDotVer)
      xHtml.Add(New XCData(""");' />
        <div class=""popover right"" id=""au_settingsmenu"" style=""display: none;"">
          <div class=""popover-content"">
            <div class=""ot-account"">
              <div class=""header-container"" style=""display:none;"">
                <img src="""))
      xHtml.Add(sOutputTimeLogo)
      xHtml.Add(New XCData(""" />
                <span class=""ot-name"">Output Time</span>
              </div>
              <div class=""signout-container"" style=""display:none;"">
                <span class=""signout"" onclick=""javascript: otsignout();"">Signout</span>
                <span class=""signin"" onclick=""javascript: otsignin();"">Signin</span>
              </div>
              <div class=""refresh-container"">
                <span class=""refresh-name"" onclick='window.external.OTRefresh();'>"))
      xHtml.Add(ChangeLanguageForText("Refresh"))
      xHtml.Add(New XCData("</span><img class=""refresh"" src="""))
      xHtml.Add(sRefresh)
      xHtml.Add(New XCData(""" title=""Refresh"" onclick='window.external.OTRefresh();' onmouseover='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sRefreshBlue)
      xHtml.Add(New XCData(""");' onmouseout ='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sRefresh)
      xHtml.Add(New XCData(""");'  />
              </div>
            </div>
          </div>
        </div>
      </div>
     <div class='task-title'>"))
      xHtml.Add(ChangeLanguageForText("Task"))
      ' The search panel starts with display:none. togglesearchtask('t') from the search icon and
      ' togglesearchtask('c') from the close icons are the page functions that switch it.
      xHtml.Add(New XCData("</div>  
     <div class='task-left' id='task-left' style='display:none;'>
        <div id='task-search'>
          <div>
            <input type='text'  id='task-search-box'  placeholder='"))
      xHtml.Add(ChangeLanguageForText("Search Task"))
      xHtml.Add(New XCData("' onkeyup='javascript:onsearchkeyup(this,event)' onkeypress='javascript:onsearchkeypress(this, event);' onfocus='onsearchfocus();' onblur='onsearchblur()' />
            <img class='search-close-icon' "))
      ' These pieces are added as plain strings rather than CDATA. Value still returns them
      ' unescaped, so the output is the same.
      xHtml.Add(" src=""")
      xHtml.Add(sClose)
      xHtml.Add(""" ")
      xHtml.Add(New XCData(" onclick='javascript:togglesearchtask(""c"");' title='"))
      xHtml.Add(ChangeLanguageForText("Close"))
      xHtml.Add(New XCData("' onmouseover='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sClose2)
      xHtml.Add(New XCData(""");' onmouseout ='javascript:mouseoveroutdotimage(this,"""))
      xHtml.Add(sClose)
      xHtml.Add(New XCData(""");' />
          </div>
          <div id='task-search-list'></div>
        </div>
      </div>
                             "))
      Return xHtml.Value
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Returns an empty string when the status code is "O", "C" or "P". For any other code it returns
  ''' a coloured span. Example: ("Waiting", "W", "#f00") gives &lt;span class='due task-status'
  ''' style='color:#f00'&gt;Waiting&lt;/span&gt;.
  ''' </summary>
  Public Function GetTaskStatusHtml(statusName As String, defaultStatus As String, sColor As String) As String
    Try
      Dim sbStatus As New System.Text.StringBuilder
      Dim sStatus As String = defaultStatus
      Select Case sStatus
        Case "O", "C", "P"
          Return ""
      End Select

      ' Only statusName is HTML-encoded. sColor is placed into the style attribute exactly as
      ' passed.
      sbStatus.Append(String.Format("<span class='due task-status' style='color:{1}'>{0}</span>", System.Net.WebUtility.HtmlEncode(statusName), sColor))
      Return sbStatus.ToString
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Assembles the right-hand block of one task row: an optional workflow marker, a progress
  ''' circle, a chat-notification icon and the assignee photo. It returns Nothing after logging an
  ''' exception.
  ''' </summary>
  Public Function GetRightSideTaskHtml(ByVal taskArgs As OTProjectTaskArgs, taskId As Int64, assigneeID As Int64, percentage As Int16, due As Int16, _
                                       Optional ByVal assigneeName As String = "", Optional ByVal source As String = "", Optional ByVal groupChatKey As String = "", _
                                       Optional ByVal haveNewMessage As Boolean = False, Optional ByVal isClosedTask As Boolean = False, Optional remoteServerID As Long = 0) As String
    Try
      Dim sNewMessageIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.chat_notification, "chat_notification.png")
      Dim sbTaskHtml As New System.Text.StringBuilder
      Dim sPhoto As String = String.Empty
      ' The workflow marker is emitted before the task-right div, not inside it.
      If taskArgs.IsWorkflow Then
        Dim sWorkflowColl As String = PLUGIN_HOST.GetEmbedImageToSourcePath("workflow_coll", "workflow_coll.png")
        sbTaskHtml.AppendFormat("<div class='task-wf'><img src='{0}'></div>", sWorkflowColl)
      End If

      sbTaskHtml.Append("<div class='task-right'>")
      ' The circle appears only when percentage is above 0 and source is not "mt". A closed task
      ' is forced to 100 only inside this branch. With percentage 40 and isClosedTask True the
      ' circle shows 100, but with percentage 0 no circle is drawn at all.
      If percentage > 0 AndAlso source <> "mt" Then
        If isClosedTask = True Then
          percentage = 100
        End If
        sbTaskHtml.AppendFormat("<div class='circle-percentage' id='circle-p{0}' percentage='{1}' due='{2}'></div>", taskId, percentage, due)
      End If

      ' The assignee photo is skipped entirely on the My Task tab.
      If Not IsMyTaskTab() Then
        ' OT-sourced or remote-server tasks have no local user record to read, so the photo is
        ' looked up by assigneeName alone, and only when a name was given.
        If IsOTTask(source) OrElse remoteServerID > 0 Then
          If Not String.IsNullOrEmpty(assigneeName) Then
            sPhoto = UserServices.GetUserPhotoPath(Nothing, assigneeName)
          End If
        Else
          ' Local tasks resolve the user by assigneeID. Their stored Name replaces the
          ' assigneeName argument, and that name is used as the photo tooltip.
          Dim userDetails = UserServices.GetUser(assigneeID)
          If Not userDetails Is Nothing Then
            assigneeName = userDetails.Name
            sPhoto = UserServices.GetUserPhotoPath(userDetails, "")
          End If
        End If
      End If

      ' The chat icon is always emitted, with id rc_ plus groupChatKey, so script can show it
      ' later. It is inline-visible only when haveNewMessage is True.
      sbTaskHtml.AppendFormat("<img id='rc_{1}' class='recent-chat' src=""{0}"" style='{2}'>", sNewMessageIcon, groupChatKey, IIf(haveNewMessage, "display:inline;", ""))

      ' No photo img is written when no path was found, for example when the user lookup returned
      ' Nothing.
      If Not String.IsNullOrEmpty(sPhoto) Then
        sbTaskHtml.AppendFormat("<img class='circle-photo' src=""{0}"" title='{1}'>", sPhoto, System.Net.WebUtility.HtmlEncode(assigneeName))
      End If
      sbTaskHtml.Append("</div>")

      Return sbTaskHtml.ToString
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' A positive serverTaskID opens an existing task by sending a message packet to the "Meeting"
  ''' plugin. Zero or a negative ID opens the calendar task editor in the context of the current
  ''' menu selection instead.
  ''' </summary>
  Public Sub OpenTask(serverTaskID As Long, Optional source As String = "", Optional remoteServerID As Int64 = 0)
    Try
      If serverTaskID > 0 Then
        Dim xMsg = New BELREDOR.Packet.protocol.client.Message
        xMsg.Id = serverTaskID
        ' viewevent and fromplugin are fixed flags, and source is passed through unchanged. rsid
        ' is added only for remote tasks.
        xMsg.SetAttribute("viewevent", 1)
        xMsg.SetAttribute("source", source)
        xMsg.SetAttribute("fromplugin", 1)

        If remoteServerID > 0 Then
          xMsg.SetAttribute("rsid", remoteServerID)
        End If

        PLUGIN_HOST.SendMessageToMyPlugin("Meeting", xMsg)
      Else
        Dim sKey = BELREDOR.Plugin.TaskActions.MakeTaskKey(serverTaskID)
        Dim xMeetingID As Int64 = 0
        Dim sFromID As String = String.Empty

        ' In mode "C" or "B", TaskKey becomes the originating ID and the caller's source is
        ' replaced by the source that OTProject looks up in OTDB, with "mt" and "le" as
        ' candidates. In mode "U", TaskKey is converted with UserID. Any other mode keeps both
        ' defaults.
        Select Case TaskMode
          Case "C", "B"
            sFromID = TaskKey

            Dim project As New OTProject()
            source = project.GetProjectSource(OTDB, sFromID, New String() {"mt", "le"})

          Case "U"
            xMeetingID = UserID(TaskKey)
        End Select

        Actions.OpenTaskInCalendar(0, source, "", sFromID, xMeetingID, "", False, remoteServerID)
      End If
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Pages in more tasks. It leaves _pageIndex and the filters as they are, unlike ChangeTaskType
  ''' and SearchTask, which reset _pageIndex to 0.
  ''' </summary>
  Public Sub ShowMoreTask()
    Try
      webTask.Document.InvokeScript("showprevmsgloaderimg")
      ' DoEvents lets the browser paint the loader image before LoadTask runs on the same thread.
      Application.DoEvents()
      LoadTask()
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Events addressed to other plugins are ignored. For this plugin, BeginInvoke queues
  ''' ChangeTaskType on the control's UI thread and returns at once.
  ''' </summary>
  Public Sub OnChangeTaskType(ByVal pluginID As String, ByVal mode As String, ByVal key As String, ByVal name As String)
    Try
      If Not pluginID = PLUGIN_ID Then Exit Sub
      BeginInvoke(New MethodInvoker(Sub() ChangeTaskType(mode, key)))
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Marshals connection-state changes onto the UI thread, because the handler touches webTask's
  ''' document.
  ''' </summary>
  Public Sub OnChangeServerConnectionState(state As BELREDOR.Plugin.PluginConnectionState, errorMessage As String)
    Try
      BeginInvoke(New MethodInvoker(Sub() ChangeServerConnectionState(state, errorMessage)))
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  Public Sub ChangeServerConnectionState(state As BELREDOR.Plugin.PluginConnectionState, errorMessage As String)
    Try
      ' The login spinner is hidden first, whatever the state.
      webTask.Document.InvokeScript("toggleloginloadingimg", New String() {CStr(0)})
      Select Case state
        ' SignOut delegates to Actions.OTSignout. SignInFailed re-enables the button and puts
        ' errorMessage in the login panel's status span with the alert class. Any state not listed
        ' only hides the spinner.
        Case Plugin.PluginConnectionState.SignOut
          Actions.OTSignout()
        Case Plugin.PluginConnectionState.SignInFailed
          webTask.Document.InvokeScript("enableloginbutton")
          webTask.Document.InvokeScript("updatestatus", New String() {errorMessage, "alert"})
        Case Plugin.PluginConnectionState.SignIn
          ' On a successful sign-in the view returns to the task screen, the account and task data
          ' are refreshed, and a sync for the "ot" source is started.
          webTask.Document.InvokeScript("showtaskscreen")
          SetOTAccount()
          ReloadProjectAndTasks()
          SyncServer.ThreadSyncTasksBySource("ot", 0)
      End Select
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Switches the list to a new menu selection and stores that selection in OTSettings.
  ''' </summary>
  Public Sub ChangeTaskType(ByVal mode As String, ByVal key As String, Optional ByVal searchVal As String = "")
    Try
      ' _lastDate goes back to a 1900-01-01 start and paging and the assignee filter are cleared.
      ' TaskKey and TaskMode must be set before LoadTask, which reads this state.
      _lastDate = New DateTime(1900, 1, 1)
      TaskKey = key
      TaskMode = mode
      _pageIndex = 0
      _assignee = 0
      _searchVal = searchVal
      LoadTask()

      ' The selection is saved after LoadTask. If loading throws, the catch below logs the error
      ' and the setting is not written.
      Dim sett As New OTSettings

      Dim setargs As New List(Of OTSettingArgs)
      setargs.Add(New OTSettingArgs() With {.Type = "last_selected_menu_key", .Value = key})
      setargs.Add(New OTSettingArgs() With {.Type = "last_selected_menu_mode", .Value = mode})
      sett.AddSettings(OTDB, setargs)

    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Marks the "A"/"D" tab as current and highlights it in the page, without resetting paging or
  ''' loading tasks.
  ''' </summary>
  Private Sub SelectAllTab()
    Try
      TaskKey = "A"
      TaskMode = "D"
      webTask.Document.InvokeScript("chooseandselectmenuonly", New String() {"A", TaskKey, TaskMode})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Resets paging and sets the "A"/"D" tab. It then calls chooseandselectmenu rather than the
  ''' menu-only variant that SelectAllTab uses.
  ''' </summary>
  Private Sub SelectAndLoadAllTab()
    Try
      _pageIndex = 0
      TaskKey = "A"
      TaskMode = "D"
      webTask.Document.InvokeScript("chooseandselectmenu", New String() {"A", TaskKey, TaskMode})
    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Runs a search from page 0 with an optional assignee filter and optional menu override. A
  ''' Nothing search value is normalised to an empty string.
  ''' </summary>
  Public Sub SearchTask(Optional ByVal searchValue As String = "", Optional ByVal key As String = "", Optional ByVal mode As String = "", Optional ByVal assigneeID As Int64 = 0)
    Try
      _pageIndex = 0
      _assignee = assigneeID
      _searchVal = searchValue
      If _searchVal Is Nothing Then
        _searchVal = String.Empty
      End If

      webTask.Document.InvokeScript("cleartasks")

      ' An assignee filter in mode "U" first switches state and the page menu to the All tab. And
      ' evaluates both sides, with no short-circuit.
      If assigneeID > 0 And TaskMode = "U" Then
        SelectAllTab()
      End If

      ' A non-empty key is applied after the All-tab switch, so it wins in TaskKey and TaskMode
      ' even though the page menu has already moved. mode is taken as given, even when it is
      ' empty.
      If Not String.IsNullOrEmpty(key) Then
        TaskKey = key
        TaskMode = mode
      End If

      LoadTask()

    Catch ex As Exception
      LogData(ex)
    End Try
  End Sub

End Class
