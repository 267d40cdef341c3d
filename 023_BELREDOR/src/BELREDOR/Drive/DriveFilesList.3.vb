' Builds the HTML for an embedded WebBrowser drive view, pushes fragments into the loaded page
' through webDrive.Document.InvokeScript, and loads and saves the view's sort and filter settings.
' The header, file container and dialog builders return markup whose handlers call page scripts or
' the host through window.external (AddFiles, AddDirectory, TrashFiles, DisableControl). The
' filter menu and breadcrumb read shared state: the chat room list, _subFolder, _isMoveFile and
' the search state. LoadSettings fills _orderBy and _orderType and the sort menu checks, and
' SaveSettings writes the sort pair back. Every builder catches its own exception, logs it with
' LogData and then returns Nothing.
Imports System.Text
Imports System.IO
Imports BELREDOR.Common.Func
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Windows.Forms
Imports BELREDOR.Plugin
Imports Newtonsoft.Json
Imports System.Runtime.ExceptionServices
Imports BELREDOR.Common
Imports BELREDOR.Common.Resource.OMMenu
Imports BELREDOR.OMDB.DTO
Imports System.Security
Imports My.Resources
Imports BELREDOR.User
Imports System.Drawing

Namespace BELREDOR.Drive
Partial Public Class DriveFilesList
    Inherits BELREDOR.Plugin.List

#Region "Sorting and Order"
#End Region

#Region "New Drive"
    'webBrowser
    Private Function GetHeaderHtml()
        ' An exception while building the markup is logged and the function then returns Nothing,
        ' because it has no declared type and reaches End Function without a Return.
        Try

            ' Each toolbar image is turned into a source string by HtmlHelper, mostly in pairs of
            ' normal and hover variants that the page's mouseover and mouseout handlers swap.
            Dim addfile2 As String = HtmlHelper.EmbedImageToSourcePath(add2_blue, "add2_blue.png")
            Dim addfile2_dark As String = HtmlHelper.EmbedImageToSourcePath(add2, "add2.png")
            Dim searchicon_ As String = HtmlHelper.EmbedImageToSourcePath(search2_1, "search4.png")
            Dim searchiconblue_ As String = HtmlHelper.EmbedImageToSourcePath(search2_blue, "search4b.png")
            Dim closes As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closes, "closegc.png")
            Dim closess As String = HtmlHelper.EmbedImageToSourcePath(closegc1, "closegc1.png")
            Dim menubtn As String = HtmlHelper.EmbedImageToSourcePath(inbox_arrow, "inbox_arrow.png")
            Dim dots As String = HtmlHelper.EmbedImageToSourcePath(dot_vertical, "dot_vertical.png")
            Dim dotsblue As String = HtmlHelper.EmbedImageToSourcePath(dot_v_b, "dot_vertical_blue.png")
            Dim refreshn As String = HtmlHelper.EmbedImageToSourcePath(refresh_n, "refresh_n.png")
            Dim refreshnblue As String = HtmlHelper.EmbedImageToSourcePath(refresh_nblue, "refresh_nblue.png")
            Dim trashn As String = HtmlHelper.EmbedImageToSourcePath(trash_n, "trash_n.png")
            Dim trashnblue As String = HtmlHelper.EmbedImageToSourcePath(trash_nblue, "trash_nblue.png")
            Dim backarrow As String = HtmlHelper.EmbedImageToSourcePath(arrow_back, "arrow_back.png")
            ' Left empty, so the settings block gets an empty style attribute and is shown by its
            ' stylesheet rules alone.
            Dim firstDisplay As String = String.Empty


            ' Markup is kept in CDATA sections inside an XML literal so quotes and tags need no
            ' escaping, and each embedded expression drops a computed string between two sections.
            Dim doc = <html>
<![CDATA[
     <ul id='file-menu' class='file-menu'>
      <li id='libackarrow'><img onclick="toggletrashfile(0);" src=']]><%= backarrow %><![CDATA['></li>
      <li id='liaddfile' class='right-nopadding addfiles'>
        <img title=']]><%= ChangeLanguageForText("Upload File") %><![CDATA[ Alt+U' onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= addfile2 %><![CDATA[");'  onmouseout ='javascript:mouseoveroutdotimage(this,"]]><%= addfile2_dark %><![CDATA[");' onclick='javascript: togglecontextmenu("addfiles", 30);' src="]]><%= addfile2_dark %><![CDATA[ "/>
        <div class="popover left" id="au_addfiles" style="display: none;">
          <div class="popover-content">
            <ul class="popover-list">
              <li class="popover-item" onclick='window.external.AddFiles();'>]]><%= ChangeLanguageForText("Upload File...") %><![CDATA[</li>
              <li class="popover-item" onclick='window.external.AddDirectory();'>]]><%= ChangeLanguageForText("Upload Folder...") %><![CDATA[</li>
              <li class="popover-item" onclick='showcreatefolder();'>]]><%= ChangeLanguageForText("Create Folder") %><![CDATA[</li>
            </ul>
          </div>
        </div>
      </li>
      <li class='searchfile nopadding' id='searchfile'><img id='searchimg'   title=']]><%= ChangeLanguageForText("Search File") %><![CDATA[' onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= searchiconblue_ %><![CDATA[");' onmouseout ='javascript:mouseoveroutdotimage(this,"]]><%= searchicon_ %><![CDATA[");' onclick="javascript: togglesearchfile('t');" src="]]><%= searchicon_ %><![CDATA[ "/></li>
     
      <li class='nopadding sub-title' id='subtitle'>]]><%= ChangeLanguageForText("Trash") %><![CDATA[</li>
      <li class="file-menu-selected" id="lismenu" style='display:inline-block;' onclick='javascript: togglecontextmenu("menus", 14);'>
        <span class="menu-name">]]><%= ChangeLanguageForText("My") %><![CDATA[</span>
        <img class="menu-arrow" src="]]><%= menubtn %><![CDATA[" />
          <div class="popover left" id="au_menus" style="display: none;">
            <div class="popover-content au_menu_popover">
              <ul class="popover-list">
              ]]><%= GetFilterHtml() %><![CDATA[
              </ul>
            </div>
          </div>
      </li>
     </ul>
    <div id="file-versions" class="file-versions">
      <img src="]]><%= backarrow %><![CDATA[" onclick="toggleversions(0);">
      <span class="version-title" dtitle=']]><%= ChangeLanguageForText("Versions") %><![CDATA['>]]><%= ChangeLanguageForText("Versions") %><![CDATA[</span>
    </div>
     <div class="file-settings" style="]]><%= firstDisplay %><![CDATA[">
        <img class="v3dots" src="]]><%= dots %><![CDATA[" onclick='javascript: togglecontextmenu("settingsmenu", 27);'  onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= dotsblue %><![CDATA[");' onmouseout ='javascript:mouseoveroutdotimage(this,"]]><%= dots %><![CDATA[");' />
        <div class="popover right" id="au_settingsmenu" style="display: none;">
          <div class="popover-content">
            <div class="file-account">
              <ul class="refresh-container">
                <li onmouseover='javascript:changeimagebyid("refresh","]]><%= refreshnblue %><![CDATA[");' onmouseout ='javascript:changeimagebyid("refresh","]]><%= refreshn %><![CDATA[");' onclick='togglesearchfile("r");'>
                  <img id="refresh" class="refresh" src="]]><%= refreshn %><![CDATA[" title="Refresh" /><span class="refresh-name">]]><%= ChangeLanguageForText("Refresh") %><![CDATA[</span>
                </li>
                <li onmouseover='javascript:changeimagebyid("trash","]]><%= trashnblue %><![CDATA[");' onmouseout ='javascript:changeimagebyid("trash","]]><%= trashn %><![CDATA[");' onclick='window.external.TrashFiles();'>
                  <img id="trash" class="refresh" src="]]><%= trashn %><![CDATA[" title="Trash" /><span class="refresh-name">]]><%= ChangeLanguageForText("Trash") %><![CDATA[</span>
                </li>
              </ul>
            </div>
          </div>
        </div>
      </div>
     <div class='file-title'>]]><%= ChangeLanguageForText("Drive") %><![CDATA[</div>
     <div class='file-left' id='file-left' style='display:block;'>
        <div id='file-search'>
          <div>
            <input type='text' id='file-search-box'  placeholder=']]><%= ChangeLanguageForText("Search") %><![CDATA[' onkeyup='javascript:onsearchkeyup(this,event)'  onkeypress='javascript:onsearchkeypress(this, event);' onfocus='onsearchfocus();' onblur='onsearchblur()' />
            <img class='search-close-icon' ]]><%= " src=""" %><%= closes %><%= """ " %><![CDATA[ onclick='javascript:togglesearchfile("c");' title=']]><%= ChangeLanguageForText("Close") %><![CDATA[' onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= closess %><![CDATA[");' onmouseout ='javascript:mouseoveroutdotimage(this,"]]><%= closes %><![CDATA[");' />
           <div class='search-content'  id='search-content-box'>
          <ul id='search-menu' class='search-menu'>
          </ul>
      </div>
          </div>
          <div id='file-search-list'></div>
        </div>
      </div>
      <div id="breadcrumb-container">
        <ul id="breadcrumb" class="breadcrumb">
        </ul>
      </div>
                             ]]>
            </html>
            ' Value joins the CDATA text and the embedded strings into one plain string, so the
            ' caller gets raw HTML rather than an XML node.
            Return doc.Value
        Catch ex As Exception
            ' On failure nothing is returned, so the caller receives Nothing instead of the header
            ' markup.
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the three search-scope choices for the current search text and hands them to the
    ''' page's setsearchmenu script.
    ''' </summary>
    Public Sub CreateAndAssignSearchMenu(searchMessage As String)
        Try
            ' Only the element count of this split is checked, and the full unsplit message goes
            ' into every menu item.
            Dim searchValues As String() = Split(searchMessage, ":")
            Dim sb As New StringBuilder
            Dim optionList() As String = {"File Name", "Folder Name", "Created By"}
            ' Split returns a one-element array even for an empty string, so this branch runs
            ' whenever the split succeeds.
            If searchValues.Length >= 1 Then
                ' The first option gets the "active" class so it is the preselected choice. For
                ' input "report" the items read "File Name: report", "Folder Name: report" and
                ' "Created By: report".
                sb.Append(GetSearchLiMenu(optionList(0), searchMessage, "active"))
                sb.Append(GetSearchLiMenu(optionList(1), searchMessage))
                sb.Append(GetSearchLiMenu(optionList(2), searchMessage))
                ' The menu reaches the page as one concatenated string of li elements, so the page
                ' must be loaded before this call.
                webDrive.Document.InvokeScript("setsearchmenu", {sb.ToString})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one search option as a list item whose sval attribute holds the option label. That
    ''' li element is what the mousedown and keydown handlers receive as this.
    ''' </summary>
    Private Function GetSearchLiMenu(searchName As String, searchValue As String, Optional className As String = "")
        Try
            Dim sb As New StringBuilder
            ' The label goes in unencoded because callers pass only the fixed option names. An
            ' empty className still leaves a trailing space in the class list, which has no
            ' effect.
            sb.AppendFormat("<li class='search-item {1}' sval='{0}' onmousedown='javascript:searchfile(this);' onkeydown='javascript:searchkeypress(this,event);'>", searchName, className)
            ' Only the user's search text is HTML-encoded, so input "a<b" shows as "a&lt;b" and
            ' cannot inject markup.
            sb.AppendFormat("{0}: <span class='search-val'>{1}</span>", searchName, System.Net.WebUtility.HtmlEncode(searchValue))
            sb.Append("</li>")
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds the scrolling file area, which holds the list target, the load-more button, the
    ''' loading indicator, the status line, the floating upload button and the move buttons.
    ''' </summary>
    Private Function GetFileContainerHtml() As String
        Try
            Dim addfile2 As String = HtmlHelper.EmbedImageToSourcePath(add2_blue, "add2_blue.png")
            Dim addfile2_dark As String = HtmlHelper.EmbedImageToSourcePath(add2, "add2.png")
            ' Unlike the header images, these come from the plugin host, which receives two
            ' resource names and two file names for each image.
            Dim loadmoreblue As String = PLUGIN_HOST.GetEmbedImageToSourcePath("more2_18", "more2_18_g", "more2_18.png", "more2_18_g.png")
            Dim loading As String = PLUGIN_HOST.GetEmbedImageToSourcePath("dots_loading", "dots_loading_g3", "dots_loading.gif", "dots_loading_g3.gif")
            Dim sb As New StringBuilder
            ' Scrolling asks the page to fetch more files, dragging over the area calls the host's
            ' DisableControl, and entering or leaving toggles scrollbar hiding with 500 as the
            ' argument.
            sb.Append("<div id='file-container' onscroll='onscrolltoloadmorefiles();' ondragover='window.external.DisableControl();' onmouseenter='javascript:togglehidescroll(""h"",this,500);'   onmouseleave='javascript: togglehidescroll(""s"",this,500);'>")
            sb.Append("<div class='hidescrolltask' style='display: none;' ></div>")
            ' The file list starts empty, and its dragstart handler lets items be dragged out of
            ' the list.
            sb.Append("<div id='file-list' ondragstart='dragStartHandler(event)'></div>")
            ' Hidden at first. Clicking its image calls loadmorefiles for earlier files.
            sb.AppendFormat("<div id='previous_message' class='previous_message' style='display: none;'><img class='info' onclick='loadmorefiles();' title='{1}' src='{0}' /></div>", loadmoreblue, ChangeLanguageForText("Show Previous Files"))
            sb.AppendFormat("<div id='loading' class='loading'><img class='load' src='{0}' /></div>", loading)
            ' The status line starts with the move-dialog text, "There are no folders to move".
            sb.AppendFormat("<div class='file-status' id='file-status'>{0}</div>", ChangeLanguageForText("There are no folders to move"))
            sb.AppendFormat("<div id='add-file-icon' title='{0} Alt+U' class='add-file-icon' onclick='javascript: window.external.AddFiles();'>", ChangeLanguageForText("Upload File"))
            sb.AppendFormat("<img onmouseover='javascript: mouseoveroutdotimage(this, ""{0}"");' onmouseout='javascript: mouseoveroutdotimage(this, ""{1}"");' src=""{1}"">", addfile2, addfile2_dark)
            sb.Append("</div>")
            ' Cancel calls toggleversions(0), the same call as the back arrow in the versions
            ' header, while Move calls domovefile.
            sb.AppendFormat("<div id='move-buttons' class='btn-container'><button class='btn btn-success' id='btnmove' style='display: inline;' onclick='domovefile()'>{0}</button><button class='btn btn-closed' id='btncancel' style='display: inline;' onclick='toggleversions(0);' type='button'>{1}</button></div>", ChangeLanguageForText("Move"), ChangeLanguageForText("Cancel"))
            ' Closes the outer file-container div opened first, so the appends must keep their
            ' order.
            sb.Append("</div>")
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shared and stateless: emits a hidden "File already exists" box whose list is emitted empty.
    ''' </summary>
    Public Shared Function GetFileAlreadyExistsHtml() As String
        Try
            Dim file_string As New StringBuilder
            ' The id file-alert-container is the handle page script uses to find this box, so the
            ' id must not change.
            file_string.Append("<div id='file-alert-container' class='alert-container file-alert-container' style='display: none;'>")
            file_string.AppendFormat("<span class='title'>{0}</span>", ChangeLanguageForText("File already exists"))
            file_string.Append("<div class='alert-box file-alert-box'>")
            file_string.Append("<ul class='file-alert-list'>")
            file_string.Append("</ul>")
            file_string.Append("</div>")
            file_string.Append("</div>")
            Return file_string.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Create Folder Html
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCreateFolderHtml() As String
        ' The dialog starts hidden. Enter and key handling on the name box go to
        ' oncreatefolderkeypress and oncreatefolderkeydown, and Create calls createfolder.
        Try
            Dim file_string As New StringBuilder
            file_string.Append("<div class='alert-container calert-container' id='create-folder-container' style='display: none;'>")
            file_string.AppendFormat("<span class='title'>{0}</span>", ChangeLanguageForText("Create Folder"))
            file_string.Append("<div class='alert-box calert-box'>")
            file_string.AppendFormat("<input type='text' id='txtfoldername' placeholder='{0}' onkeypress='oncreatefolderkeypress(this, event)' onkeydown='oncreatefolderkeydown(this, event)' />", ChangeLanguageForText("Folder Name"))
            file_string.Append("<div class='btn-container'>")
            file_string.AppendFormat("<button class='btn btn-success' onclick='createfolder();'>{0}</button><button class='btn btn-closed' type='button' onclick='hidecreatefolder();'>{1}</button>", ChangeLanguageForText("Create"), ChangeLanguageForText("Cancel"))
            file_string.Append("</div>")
            ' The required-name message is written into the markup up front and is not added on
            ' demand.
            file_string.AppendFormat("<span class='status'>{0}</span>", ChangeLanguageForText("Folder Name Required!")) 'Folder Name Required!
            file_string.Append("</div>")
            file_string.Append("</div>")
            Return file_string.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shared builder for the hidden rename dialog with a name box, an empty extension label, an
    ''' empty error holder and Save and Cancel buttons.
    ''' </summary>
    Public Shared Function GetRenameHtml() As String
        Try
            Dim file_string As New StringBuilder
            file_string.Append("<div class='alert-container calert-container' id='rename-container' style='display: none;'>")
            file_string.AppendFormat("<span class='title'>{0}</span>", ChangeLanguageForText("Rename"))
            file_string.Append("<div class='alert-box calert-box'>")
            file_string.Append("<div id='input-holder'>")
            ' lblextension sits beside the input and is emitted empty.
            file_string.AppendFormat("<input type='text' id='txtrenamefile' placeholder='{0}' onkeypress='onrenamekeypress(this, event)' onkeydown='onrenamekeydown(this, event)' /><span id='lblextension'></span>", ChangeLanguageForText("File Name"))
            file_string.Append("</div>")
            file_string.Append("<div id='error-holder'>")
            file_string.Append("</div>")
            file_string.Append("<div class='btn-container'>")
            file_string.AppendFormat("<button id='btnsave' class='btn btn-success' onclick='dorenamefile()'>{0}</button><button id='btncancel' class='btn btn-closed' type='button' onclick='hiderenamebox();'>{1}</button>", ChangeLanguageForText("Save"), ChangeLanguageForText("Cancel"))
            file_string.Append("</div>")
            ' Uses the same "Folder Name Required!" text as the create-folder dialog, even though
            ' this dialog renames files.
            file_string.AppendFormat("<span class='status'>{0}</span>", ChangeLanguageForText("Folder Name Required!"))
            file_string.Append("</div>")
            file_string.Append("</div>")
            Return file_string.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the view filter: three fixed entries with mode D, then one entry per chat room with
    ''' mode C, each calling selectmenu with its mode and key.
    ''' </summary>
    Private Function GetFilterHtml() As String
        Try
            ' Sorting by ChatRoomName puts the room entries in name order below the fixed entries.
            Dim myChats As List(Of ChatRoomInfo) = UserServices.GetChatRooms.OrderBy(Function(c) c.ChatRoomName).ToList
            Dim sb As New StringBuilder
            With sb
                .AppendFormat("<li id='li_{0}' class='popover-item' mode='{2}' onclick='javascript: selectmenu(this, ""{2}"",""{0}"");'>{1}</li>", "M", ChangeLanguageForText("My"), "D")
                .AppendFormat("<li id='li_{0}' class='popover-item' mode='{2}' onclick='javascript: selectmenu(this, ""{2}"",""{0}"");'>{1}</li>", "A", ChangeLanguageForText("All"), "D")
                ' The bottom-sep class sets the last fixed entry apart from the chat room entries
                ' that follow.
                .AppendFormat("<li id='li_{0}' class='popover-item bottom-sep' mode='{2}' onclick='javascript: selectmenu(this, ""{2}"",""{0}"");'>{1}</li>", "S", ChangeLanguageForText("Shared with me"), "D")
                For Each chat_room As ChatRoomInfo In myChats
                    ' The key is HTML-encoded for the id attribute and script-escaped for the
                    ' onclick argument, since each attribute needs its own escaping. The room name
                    ' is HTML-encoded and shown with a leading "#".
                    .AppendFormat("<li id='li_{0}' class='popover-item' mode='{2}' onclick='javascript: selectmenu(this, ""{2}"",""{3}"");'>#{1}</li>", System.Net.WebUtility.HtmlEncode(chat_room.ChatRoomKey), System.Net.WebUtility.HtmlEncode(chat_room.ChatRoomName), "C", EncodeForScriptAttribute(chat_room.ChatRoomKey))
                Next
            End With

            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the folder path trail for the current _subFolder. It returns an empty string at root
    ''' or while a search is active.
    ''' </summary>
    Private Function GetBreadCrumbHtml() As String
        Try
            If String.IsNullOrEmpty(Me._subFolder) OrElse IsSearchFiles() Then Return String.Empty
            Dim sb As New StringBuilder()
            ' The path is split on backslashes. For "A\B\C" the trail is Root, A, B and C, and
            ' only C is plain text.
            Dim splitted As String() = Me._subFolder.Split("\")
            Dim _arrow As String = HtmlHelper.EmbedImageToSourcePath(arrow_r_active_12, "arrow_r_active_12.png")
            Dim previous As String = String.Empty
            With sb
                ' Root calls togglesearchfile with an empty path, using "mf" while a file move is
                ' in progress and "f" otherwise, so the trail also works inside the move dialog.
                .AppendFormat("<li class='link' onclick='togglesearchfile(""{1}"","""")'>{0}</li>", ChangeLanguageForText("Root"), IIf(_isMoveFile, "mf", "f"))
                .AppendFormat("<li><img src='{0}' /></li>", _arrow)
                ' The loop runs to Count - 2 so every segment except the last becomes a link. A
                ' single segment "A" skips the loop and shows only Root followed by A.
                For i As Int16 = 0 To splitted.Count - 2
                    ' previous builds up the path, so for "A\B\C" the links carry "A" and then
                    ' "A\B", each opening that ancestor folder.
                    previous = Path.Combine(previous, splitted(i))
                    ' The display name is HTML-encoded, and the path first goes through
                    ' ConvertToHtmlPath and then is script-escaped because it becomes a quoted
                    ' argument inside onclick.
                    .AppendFormat("<li class='link' onclick='togglesearchfile(""{2}"",""{1}"")'>{0}</li>", System.Net.WebUtility.HtmlEncode(splitted(i)), EncodeForScriptAttribute(ConvertToHtmlPath(previous)), IIf(_isMoveFile, "mf", "f"))
                    .AppendFormat("<li><img src='{0}' /></li>", _arrow)
                Next
                ' The current folder is the last segment and is the only item without a click
                ' handler.
                .AppendFormat("<li class='last'>{0}</li>", System.Net.WebUtility.HtmlEncode(splitted(splitted.Count - 1)))
            End With
            Return sb.ToString
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Makes a value safe to place inside a quoted JavaScript string that is itself inside an HTML
    ''' attribute. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EncodeForScriptAttribute(value As String) As String
        If value Is Nothing Then Return String.Empty
        ' Quotes, angle brackets and line breaks become JavaScript escapes, so O'Neil becomes
        ' O\x27Neil and cannot end the string literal or the attribute.
        Dim escaped As String = value.Replace("""", "\x22").Replace("'", "\x27").Replace("<", "\x3C").Replace(">", "\x3E").Replace(vbCr, "\r").Replace(vbLf, "\n")
        ' HTML-encoding comes second so characters such as & survive attribute parsing. The
        ' browser decodes them before the script runs and sees the escaped string.
        Return System.Net.WebUtility.HtmlEncode(escaped)
    End Function

    ''' <summary>
    ''' Re-applies the stylesheet to the web view and then passes the current custom scrollbar theme
    ''' to the page.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            AppendStyleSheet(webDrive)
            webDrive.Document.InvokeScript("changecustomscrollbartheme", {GetCustomScrollbarTheme()})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the page's own title ("h") when the host has the right-side plugin enabled, and shows
    ''' it ("s") otherwise.
    ''' </summary>
    Private Sub OnHideTitle()
        Try
            If _host.IsRightSidePluginEnabled Then
                webDrive.Document.InvokeScript("showfiletitle", {"h"})
            Else
                webDrive.Document.InvokeScript("showfiletitle", {"s"})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Focus goes to the browser control so keyboard input reaches the page.
    ''' </summary>
    Private Sub OnFocusList()
        Try
            Me.webDrive.Focus()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Reads the saved sort and filter settings, applies them to the fields, the page and the sort
    ''' menu checks, and falls back to defaults where a value is missing or unknown.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            ' Requests four keys at once. Each key is applied only if it comes back, so a missing
            ' DriveOrderBy leaves _orderBy at its current value.
            Dim settingsFromDB As List(Of Settings) = ModCommon.OMDB.GetSettingsValue({"DriveOrderBy", "DriveOrderType", "DriveMode", "DriveKey"}, False)
            Dim _mode As String = String.Empty
            Dim _key As String = String.Empty

            If (settingsFromDB IsNot Nothing AndAlso settingsFromDB.Count > 0) Then

                For Each setting As Settings In settingsFromDB

                    Select Case setting.Type
                        Case "DriveOrderBy"
                            _orderBy = setting.Value
                        Case "DriveOrderType"
                            _orderType = setting.Value
                        Case "DriveMode"
                            _mode = setting.Value
                        Case "DriveKey"
                            _key = setting.Value
                    End Select

                Next

                ' The saved filter is restored only when a mode or a key was stored. Otherwise the
                ' page keeps its own default selection.
                If (Not String.IsNullOrEmpty(_mode) OrElse Not String.IsNullOrEmpty(_key)) Then

                    Dim assignModeKey As Boolean = True

                    ' A saved chat room filter whose room no longer exists is cleared in storage
                    ' and not applied. For example, mode "C" with a deleted room's key resets both
                    ' values to empty.
                    If _mode = "C" AndAlso User.UserServices.GetChatRoom(_key) Is Nothing Then
                        assignModeKey = False
                        SaveModeAndKeySettings(String.Empty, String.Empty)
                    End If

                    If assignModeKey Then
                        Me.AssignModeKey(_mode, _key)
                        ' selectmenuonly updates the menu selection in the page after
                        ' AssignModeKey has set the filter, so the page document must already be
                        ' loaded.
                        Me.webDrive.Document.InvokeScript("selectmenuonly", {_mode, _key})
                    End If
                End If

            End If

            ' Any order value other than "name" or "size", including an empty one, checks sort by
            ' date.
            Select Case _orderBy
                Case "name"
                    mnuSortByName.Checked = True
                Case "size"
                    mnuSortBySize.Checked = True
                Case Else
                    mnuSortByDate.Checked = True
            End Select

            ' An empty order type becomes "desc" before the menu is set, so the default is
            ' descending.
            If (String.IsNullOrEmpty(_orderType)) Then _orderType = "desc"

            ' Only the exact value "desc" checks descending. Anything else, such as "asc" or a
            ' misspelling, checks ascending.
            Select Case _orderType
                Case "desc"
                    mnuDecending.Checked = True
                Case Else
                    mnuAscending.Checked = True
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves only the sort field and direction. The filter mode and key are saved separately
    ''' through SaveModeAndKeySettings.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            Dim settingsToSave As New List(Of Settings)
            settingsToSave.Add(New Settings() With {.Type = "DriveOrderBy", .Value = _orderBy})
            settingsToSave.Add(New Settings() With {.Type = "DriveOrderType", .Value = _orderType})
            ' Writes both sort values in one call, so they are always stored as a pair.
            ModCommon.OMDB.SaveSettings(settingsToSave)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
End Namespace
