' Builds the HTML page for a ticket view hosted in a WinForms WebBrowser, then pushes updates from
' background threads into that page on the UI thread. BrowserControlDocumentWrite assembles the
' page once from the subject header plus the reply panel, right info panel and merge-ticket
' markup. Images are inlined through HtmlHelper.EmbedImageToSourcePath, and _deskScript becomes
' window.external so page script can call back into .NET. AssignStyleSheet then injects the CSS
' and JavaScript into the loaded document, and SetVisitorWidth calls one of the injected
' functions. The OnThread and Display handlers check Created and use BeginInvoke so that only the
' UI thread touches the browser.
Imports BELREDOR.Plugin
Imports BELREDOR.Common
Imports mshtml

Partial Public Class TicketDetail
    Inherits Details

#Region "Settings"
#End Region

#Region "Ticket Browsing"
    'Ticket Browsing
    Public Sub BrowserControlDocumentWrite()
        ' Any exception is logged and swallowed, so a failure leaves the browser in whatever state
        ' it reached.
        Try
            ' Grey and blue edit icons form a pair: the page's mouseover and mouseout handlers
            ' swap the src between them.
            Dim editImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_g, "edit-g.png", True)
            Dim editImgBlue = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_b, "edit-b.png", True)
            ' The page is built only while the control has no document, so repeated calls don't
            ' rebuild it and only make sure the scripting object is attached.
            If Me.webTicket.Document Is Nothing Then
                ' Placeholders {0} to {2} are the bottom, right and merge panels appended after
                ' the chat area. {3} and {4} are the grey and blue edit icons, {5} puts Me.Key in
                ' the ticketid attribute, and {6} is the localized tooltip. The doubled quotes in
                ' the VB string produce literal double quotes around the JavaScript image
                ' arguments.
                Dim docHtml = String.Format("<html><body ><div class='ticket-header-fixed'></div><div id='ticket-subject' ticketid='{5}' contenteditable='false' onkeypress ='javascript: subjectkeypress(this,event);' onmouseover='javascript:mouseoversubject(this);' onmouseout='javascript:mouseoutsubject(this);' onfocusout='javascript:onFocusOutSubject();' class='subject'></div><div id='ticket-subject-edit' class='pull-right subject-edit' onmouseenter='javascript:mouseovereditsubjimg(this);' onmouseleave='javascript:mouseouteditsubjimg(this);'><img id='edit_subject' class='edit_subject_img' src='{3}' title='{6}' onclick='EditSubject();' onmouseover='javascript:mouseovereditimg(this,""{4}"");' onmouseout='javascript:mouseouteditimg(this,""{3}"");' ></img></div><span class='radius-box server-status hide'>Success</span><div id='ticket-chats' class='ticket-chats'  onmouseup='javascript:ticketselectionchange(this);' ></div>{0}{1}{2}</body></html>", GetBottomPanel(), GetRightPanelHTML(), GetMergeTicketHtml(), editImg, editImgBlue, Me.Key, ModCommon.ChangeLanguageForText("Edit Subject"))
                Me.webTicket.DocumentText = docHtml
                ' The null-conditional call skips Write when Document is still Nothing right after
                ' DocumentText is assigned.
                Me.webTicket.Document?.Write(docHtml)
            End If
            ' The scripting object is attached only once; page script such as the Stop button's
            ' window.external.StopImproveReply() is routed to _deskScript.
            If Me.webTicket.ObjectForScripting Is Nothing Then
                Me.webTicket.ObjectForScripting = _deskScript
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the reply area as a plain HTML string: toolbar, find box, editable reply box,
    ''' signature, reply-type tabs, send buttons and the submit-status popover.
    ''' </summary>
    Private Function GetBottomPanel() As String
        ' Most icons come in grey and blue pairs; the blue one is passed to the mouseover handler
        ' and the grey one to mouseout.
        Dim sendImgLink = HtmlHelper.EmbedImageToSourcePath(My.Resources.send_13, "send_13.png", True)
        Dim uparrImgLink = HtmlHelper.EmbedImageToSourcePath(My.Resources.uparrow, "uparrow.png", True)
        Dim uparrImg2Link = HtmlHelper.EmbedImageToSourcePath(My.Resources.uparrow2, "uparrow2.png", True)
        Dim uparrImg2LinkBlue = HtmlHelper.EmbedImageToSourcePath(My.Resources.uparrow2_blue, "uparrow2_blue.png", True)
        Dim downArrowImgLink = HtmlHelper.EmbedImageToSourcePath(My.Resources.downarrow2, "downarrow2.png", True)
        Dim downArrowImgLinkBlue = HtmlHelper.EmbedImageToSourcePath(My.Resources.downarrow2_blue, "downarrow2_blue.png", True)
        Dim imgsearchicon = HtmlHelper.EmbedImageToSourcePath(My.Resources.search_icon_3, "search_icon_3.png", True)
        Dim imgclosegc = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc, "closegc3.png", True)
        Dim imgclosegc1 = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc1, "closegc1.png", True)
        Dim imgAt As String
        ' GetAtOperatorHtml has no declared return type, so its Object result is converted to a
        ' string before being embedded.
        Dim atop = CStr(GetAtOperatorHtml())
        Dim hideSignatureEmail = String.Empty
        Dim strClass = String.Empty
        Dim labelE = ModCommon.ChangeLanguageForText("Email Reply")
        Dim labelC = ModCommon.ChangeLanguageForText("Chat Reply")
        ' For a contact user, the signature icon, canned response and Internal Notes tab are
        ' hidden with inline display:none. The chat tab gets the hidee class, and both the email
        ' and chat tab labels become the single word "Reply".
        If ModCommon.DCLIENT.IsContactUser Then
            hideSignatureEmail = "display:none;"
            strClass = "hidee"
            labelE = ModCommon.ChangeLanguageForText("Reply")
            labelC = labelE
        End If

        ' imgAt is the animated loader shown in the reply-load toolbar item.
        imgAt = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20_2, "load_20_2.gif", True)
        Dim imgprocessing = HtmlHelper.EmbedImageToSourcePath(My.Resources.loader_circle_new_1___3_, "loader1.gif", True)
        Dim filesendimg = HtmlHelper.EmbedImageToSourcePath(My.Resources.file_send_s, "file_send_s2.png", True)
        Dim filesendimgb = HtmlHelper.EmbedImageToSourcePath(My.Resources.file_send_s_blue, "file_send_s2_b.png", True)
        Dim cannedResponseImgL = HtmlHelper.EmbedImageToSourcePath(My.Resources.book_161, "book_162.png", True)
        Dim cannedResponseImgLB = HtmlHelper.EmbedImageToSourcePath(My.Resources.book_161_blue, "book_162_b.png", True)
        Dim signImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_dark, "edit1.png", True)
        Dim signImgB = HtmlHelper.EmbedImageToSourcePath(My.Resources.edit_dark_blue, "edit1_b.png", True)
        Dim imgE = HtmlHelper.EmbedImageToSourcePath(My.Resources.email_reply2, "email_reply2.png", True)
        Dim imgN = HtmlHelper.EmbedImageToSourcePath(My.Resources.internal_notes2, "internal_notes2.png", True)
        Dim imgC = HtmlHelper.EmbedImageToSourcePath(My.Resources.chatreply2, "chatreply2.png", True)
        Dim imgF = HtmlHelper.EmbedImageToSourcePath(My.Resources.fb, "facebookreply4.png", True)

        ' CDATA sections let raw HTML, with mixed quotes and &nbsp;, sit inside a VB XML literal
        ' without being parsed as XML. The embedded expressions splice strings in between the
        ' sections.
        Dim xBottomPanel = <html><![CDATA[
<div class='reply-container'>
  ]]><%= atop %><![CDATA[
  <div class='reply-toolbar'><div class='ticket-loading'>]]><%= ModCommon.ChangeLanguageForText("Loading...") %><![CDATA[</div>
  <div class='ticket-processing'>]]><%= ModCommon.ChangeLanguageForText("Processing...") %><![CDATA[<img src="]]><%= imgprocessing %><![CDATA[" /><span class='ticket-stop' title=']]><%= ModCommon.ChangeLanguageForText("Stop") %><![CDATA[' onclick='window.external.StopImproveReply();'></span></div>
    <span id='reply-typing-box'></span>
    <ul class='reply-toolbar-items'>
      <li id='reply-load'><img src="]]><%= imgAt %><![CDATA[" /></li>
      <li id='signature-icon' onclick='javascript: togglesignature();' style=']]><%= hideSignatureEmail %><![CDATA['><img  draggable='false' onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= signImgB %><![CDATA[");' onmouseout='javascript:mouseoveroutdotimage(this,"]]><%= signImg %><![CDATA[");' src="]]><%= signImg %><![CDATA[" title=']]><%= ModCommon.ChangeLanguageForText("Signature") %><![CDATA[' /></li>
      <li class='dropdown-toggle' style=']]><%= hideSignatureEmail %><![CDATA['><img  draggable='false' onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= cannedResponseImgLB %><![CDATA[");' onmouseout='javascript:mouseoveroutdotimage(this,"]]><%= cannedResponseImgL %><![CDATA[");' onclick='javascript: opencannedresponse(this);' class='dropdown-toggle' src="]]><%= cannedResponseImgL %><![CDATA[" title=']]><%= ModCommon.ChangeLanguageForText("Canned Response") %><![CDATA[' />]]><%= StringHelper.GetCannedResponseHTML("right") %><![CDATA[</li>
      <li id='fileattach' onclick='javascript: openattachment();'><img  draggable='false' onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= filesendimgb %><![CDATA[");' onmouseout='javascript:mouseoveroutdotimage(this,"]]><%= filesendimg %><![CDATA[");' src="]]><%= filesendimg %><![CDATA[" title=']]><%= ModCommon.ChangeLanguageForText("Attach File") %><![CDATA[' /></li>
    </ul>
    <span class='radius-box alert hide server-status'>Connection Failed</span>
    <div id="search-box">
      <ul>
        <li class="s-min-width">
          <img class="img-abs img-abs-search" src="]]><%= imgsearchicon %><![CDATA[" />
        </li>
        <li>
          <input type="text" id="txtsearch" width="200" onkeydown="onsearchkeydown(this, event);" />
        </li>
        <li class="s-min-width">
          <img class="img-abs img-cur" src="]]><%= imgclosegc %><![CDATA[" onmouseover='javascript:mouseoveroutimagetag(this,"]]><%= imgclosegc1 %><![CDATA[");'  onmouseout ='javascript:mouseoveroutimagetag(this,"]]><%= imgclosegc %><![CDATA[");' onclick="togglesearchbox(0);" />
        </li>
        <li class="s-min-width">
          <img id="img-arrow-next" class="s-arrow img-abs img-cur" src="]]><%= uparrImg2Link %><![CDATA[" onmouseover='javascript:mouseoveroutimagetag(this,"]]><%= uparrImg2LinkBlue %><![CDATA[");'  onmouseout ='javascript:mouseoveroutimagetag(this,"]]><%= uparrImg2Link %><![CDATA[");' onclick="findsearchnext();" />
        </li>
        <li class="s-min-width">
          <img id="img-arrow-prev" class="s-arrow img-abs img-cur img-abs-prev" src="]]><%= downArrowImgLink %><![CDATA[" onmouseover='javascript:mouseoveroutimagetag(this,"]]><%= downArrowImgLinkBlue %><![CDATA[");'  onmouseout ='javascript:mouseoveroutimagetag(this,"]]><%= downArrowImgLink %><![CDATA[");' onclick="findsearchprevious();" />
        </li>
      </ul>
      <div id="search-no-match">No Matches Found!</div>
    </div>
  </div>
  <div id='reply-splitter' class='splitter row'></div>
  <div id='reply-box' class='reply-box' contenteditable='true' ondblclick='onreplyboxdblclick(this);' onkeypress='return onreplykeypress(this, event);' onkeydown='onreplykeydown(this, event);'></div>
  <div id='reply-attachemnt'><ul class='reply-attachemnt-list'></ul></div>
  <div id="signature"><pre>]]><%= System.Net.WebUtility.HtmlEncode(ModCommon.DCLIENT.Signature) %><![CDATA[</pre></div>
  <div class='reply-bottom'>
    <ul class='reply-tabs'>
      <li id='reply-tab-E' class='active' onclick='javascript: selectreplytab("E","","1");'>
        <img  src="]]><%= imgE %><![CDATA[" /> ]]><%= labelE %><![CDATA[
      </li>
      <li id='reply-tab-N' onclick='javascript: selectreplytab("N","","1");' style=']]><%= hideSignatureEmail %><![CDATA['>
        <img  draggable='false' id='replyn' src="]]><%= imgN %><![CDATA[" /> ]]><%= ModCommon.ChangeLanguageForText("Internal Notes") %><![CDATA[
      </li>
      <li id='reply-tab-C' class='disabled ]]><%= strClass %><![CDATA[' onclick='javascript: selectreplytab("C","","1");'>
        <img  draggable='false'  id='replyc' src="]]><%= imgC %><![CDATA[" /> ]]><%= labelC %><![CDATA[ 
      </li>
     <li id='reply-tab-F' class='disabled'  onclick='javascript: selectreplytab("F","","1");'>
        <img  draggable='false'  id='replyc' src="]]><%= imgF %><![CDATA[" /> ]]><%= ModCommon.ChangeLanguageForText("Facebook Reply") %><![CDATA[ 
      </li>
    </ul>
    <div class='reply-send'>
      <button class='btn btn-xs btn-success dropdown-toggle dropdown-status btn-reply btn-reply-N' type='button' ttype='N'  style='display:none' onclick='javascript:sendmsg(this);'><img  draggable='false' src="]]><%= sendImgLink %><![CDATA[" style='vertical-align:sub;' /> &nbsp;Post</button>
      <button id='btn-chat' class='btn btn-xs btn-success dropdown-toggle dropdown-status btn-reply btn-reply-C' type='button'  ttype='C' onclick='javascript:sendmsg(this);' style='display:none'><img  draggable='false' src="]]><%= sendImgLink %><![CDATA[" style='vertical-align:sub;' /> &nbsp;Send</button>
       <button id='btn-facebook' class='btn btn-xs btn-success dropdown-toggle dropdown-status btn-reply btn-reply-F' type='button'  ttype='F' onclick='javascript:sendmsg(this);' style='display:none'><img  draggable='false' src="]]><%= sendImgLink %><![CDATA[" style='vertical-align:sub;' /> &nbsp;Send</button>
      <div class='btn-group btn-reply btn-reply-E' style='display:block'>
        <button id='btn-status' class='btn btn-xs btn-success dropdown-toggle dropdown-status' type='button' ttype='E' onclick='javascript:sendmsg(this);'>Submit as Pending</button>
        <button class='btn btn-xs btn-success dropdown-toggle' data-toggle='dropdown' type='button' onclick='javascript: showackusers("bstatus", -113);'>&nbsp;<img  draggable='false' src="]]><%= uparrImgLink %><![CDATA[" /></button>
      </div>
      <div class='popover-container right'>
        <div class='popover left' id='au_bstatus' style='display: none;'>
          <div class='popover-content'>
            <ul class='popover-list'>
              <li class='popover-item'><a onclick='javascript:changestatusandsendmsg(this);'>]]><%= ModCommon.ChangeLanguageForText("Submit as") & " " & ModCommon.ChangeLanguageForText("Open") %><![CDATA[</a></li>
              <li class='popover-item'><a onclick='javascript:changestatusandsendmsg(this);'>]]><%= ModCommon.ChangeLanguageForText("Submit as") & " " & ModCommon.ChangeLanguageForText("Pending") %><![CDATA[</a></li>
              <li class='popover-item'><a onclick='javascript:changestatusandsendmsg(this);'>]]><%= ModCommon.ChangeLanguageForText("Submit as") & " " & ModCommon.ChangeLanguageForText("Progress") %><![CDATA[</a></li>
              <li class='popover-item'><a onclick='javascript:changestatusandsendmsg(this);'>]]><%= ModCommon.ChangeLanguageForText("Submit as") & " " & ModCommon.ChangeLanguageForText("Closed") %><![CDATA[</a></li>
            </ul>
          </div>
        </div>
      </div>
    </div>
  </div>
</div>
             ]]></html>
        ' Value concatenates the CDATA text and the embedded strings without escaping. Markup from
        ' GetAtOperatorHtml and GetCannedResponseHTML therefore stays live HTML. The signature is
        ' the one value passed through HtmlEncode, so it shows as literal text inside the pre.
        Return xBottomPanel.Value
    End Function

    ''' <summary>
    ''' Builds a hidden popover (id au_at) listing every operator's user name, each HTML-encoded. If
    ''' building fails, the exception is logged and the function returns Nothing.
    ''' </summary>
    Private Function GetAtOperatorHtml()
        Try
            Dim sb As New Text.StringBuilder
            ' The list is fetched each time the panel is built, so it reflects the operators known
            ' at that moment.
            Dim operators = OperatorCollections.GetOperators()
            sb.Append("<div class='popover-container'>")
            sb.Append("<div class='popover left' id='au_at' style='display: none;'> ")
            sb.Append("<div class='popover-content'>")
            sb.Append("<ul class='popover-list'>")
            ' Each operator yields one list item; an empty collection leaves an empty ul inside
            ' the popover.
            For Each opr As DeskOperator In operators
                sb.AppendFormat("<li class='popover-item'>{0}</li>", System.Net.WebUtility.HtmlEncode(opr.UserName))
            Next
            sb.Append("</ul>")
            sb.Append("</div>")
            sb.Append("</div>")
            sb.Append("</div>")
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the right-hand visitor panel as an HTML string. It holds a collapse arrow, splitter,
    ''' contact header, recent pages, connection details, recent tickets and contact tags. Its spans
    ''' and lists start empty for page script to fill.
    ''' </summary>
    Private Function GetRightPanelHTML() As String
        Dim imgarrowleft = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_l_active1, "arrow-l-active1.png", True)
        Dim imgarrowright = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_r_active1, "arrow-r-active1.png", True)
        Dim imgarrowleftblue = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_l_active1_blue, "arrow-l-activeb.png", True)
        Dim imgarrowrightblue = HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow_r_active1_blue, "arrow-r-activeb.png", True)
        Dim imgdarrowrow = HtmlHelper.EmbedImageToSourcePath(My.Resources.d_arrow, "d-arrow.png", True)
        Dim imguarrowrow = HtmlHelper.EmbedImageToSourcePath(My.Resources.u_arrow, "u-arrow.png", True)
        Dim imgload = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif", True)
        ' backGColor is handed to toggleborder as the tag input's focus border color. It is black
        ' by default; under the dark theme it is gray and the loader gif is switched too.
        Dim backGColor = Color.Black
        If Template.IS_DARK_THEME Then
            imgload = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20_2, "load_20_2.gif", True)
            backGColor = Color.Gray
        End If

        ' Uses the same CDATA-in-XML-literal technique as GetBottomPanel, and the same unescaped
        ' Value result.
        Dim html As XElement = <html><![CDATA[
<div id='ticket-info' class='ticket-info'>
  <div class='fix-setting' onclick='javascript: togglevisitorinfo(this, 1);'>
   <img   draggable='false' class='fix-setting-arrow' src="]]><%= imgarrowleft %><![CDATA[" onmouseover='javascript:mouseoveroutarrowimage(this,"]]><%= imgarrowleftblue %><![CDATA[","]]><%= imgarrowrightblue %><![CDATA[","O");' onmouseout='javascript:mouseoveroutarrowimage(this,"]]><%= imgarrowleft %><![CDATA[","]]><%= imgarrowright %><![CDATA[", "T" );' />
  </div>
  <div id='tinfo-splitter' class='splitter column'></div>
  <div class='ticket-info-header'>
    <i class='ustatus offline'></i>
    <span class='header-name'></span><br />
    <span class='header-email'></span>
    <span class="header-localtime"></span>
    <span class="header-country"></span>
    <span class="header-phone"></span>
  </div>
  <div id='recent-pages-info' style='display:none;'><br>
    <div class='rt-arrow'><img  draggable='false' class='recent-ticket-arrow' onclick='javascript: togglevisitorheader(this, "recent-pages");' src="]]><%= imgdarrowrow %><![CDATA["></div>
    <span class='header-name'>Pages</span>
    <ul class='recent-pages' style='display:block'>
    </ul>
  </div>
  <div id='system-details-info' style='display:none;'><br />
    <div class='rt-arrow'><img draggable='false' class='recent-ticket-arrow' onclick='javascript: togglevisitorheader(this, "system-details");' src="]]><%= imgdarrowrow %><![CDATA["></div>
    <span class='header-name'>Connection</span><br />
    <div class='system-details' style='display:block'>
      <img class='img-browser' />
      <img class='img-os' />
    </div>
  </div>
  <div class='recent-tickets'><br />
    <div class='rt-arrow'><img  draggable='false' class='recent-ticket-arrow' src="]]><%= imgdarrowrow %><![CDATA[" onclick='javascript:togglerecentticket(this);' /></div>
    <span class='header-name'>]]><%= ModCommon.ChangeLanguageForText("Tickets") %><![CDATA[</span>
    <span class='ticket-count'></span>
    <ul class='recent-ticket-list' style='display:block;'>
    </ul>
  </div>
  <div class='recent-ticket-more'>
    <span class='more-dot' title=']]><%= ModCommon.ChangeLanguageForText("Load More Tickets") %><![CDATA[' onclick='javascript:loadmorerecenttickets();'>...</span>
    <img class='more-load' src="]]><%= imgload %><![CDATA[" />
  </div>
  <div class='recent-contact-tags'>
    <br>
    <div class='rt-arrow'><img class='recent-ticket-arrow' onclick='javascript: togglerecentcontacttags(this);' src="]]><%= imgdarrowrow %><![CDATA["></div>
    <span class='header-name'>]]><%= ModCommon.ChangeLanguageForText("Contact Tags") %><![CDATA[</span>
    <div class='recent-contact-tags-more' style='display:block;'>
      <ul class='contact-tags'>
        <li class='noborder'>
          <input class='add-tag-input' id='addcontacttag' onfocus='javascript: toggleborder(this, true,"]]><%= Global.BELREDOR.Common.Modcommon.FromColor(backGColor) %><![CDATA[")' onblur='javascript: toggleborder(this, false)' onkeypress='javascript: addcontacttag(this, event);' type='text' placeholder=']]><%= ModCommon.ChangeLanguageForText("Add Tag") %><![CDATA[' style='display:block;'>
        </li>
      </ul>
    </div>
  </div>
</div>
             ]]></html>
        Return html.Value
    End Function

    ''' <summary>
    ''' Injects HtmlHelper's CSS and JavaScript into a browser whose document has already loaded. If
    ''' Document is Nothing or has no head element, the exception is caught and logged, and nothing
    ''' is injected.
    ''' </summary>
    Public Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
        Try
            Dim wBrowserName = wBrowser.Name
            ' createStyleSheet on the MSHTML document adds a new style sheet at index 0 of the
            ' document's collection. The result is held as Object, so cssText is set late-bound.
            Dim cssObj As Object = DirectCast(DirectCast(wBrowser.Document.DomDocument, IHTMLDocument2).createStyleSheet("", 0), IHTMLStyleSheet2)
            cssObj.cssText = HtmlHelper.GetStyles()

            ' Indexing the first head element throws when the document has none; the Catch below
            ' handles that.
            Dim head = wBrowser.Document.GetElementsByTagName("head")(0)

            ' The script text is set through MSHTML's IHTMLScriptElement before the element is
            ' appended, so the browser runs the code on insertion and its functions become
            ' callable from the markup and InvokeScript.
            Dim s = wBrowser.Document.CreateElement("script")
            Dim ss = DirectCast(s.DomElement, IHTMLScriptElement)
            ss.text = HtmlHelper.GetJS()
            head.AppendChild(s)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the saved visitor panel width by calling the page function setdefaultvisitorwidth.
    ''' It does nothing when there is no config or the width is empty, and it needs the injected
    ''' script to be present already.
    ''' </summary>
    Private Sub SetVisitorWidth()
        Try
            Dim config = TicketConfigHelper.Load()
            If (config Is Nothing OrElse String.IsNullOrEmpty(config.VisitorInfoWidth)) Then Return
            ' Document is not null-checked here; if the browser has no document the resulting
            ' exception is logged.
            Me.webTicket.Document.InvokeScript("setdefaultvisitorwidth", New String() {config.VisitorInfoWidth})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Can be called from any thread. Created is checked first because BeginInvoke needs the form's
    ''' window handle. The update is queued asynchronously, and exceptions raised inside the queued
    ''' delegate escape this Try because it runs later on the UI thread.
    ''' </summary>
    Public Sub OnThreadServerStatusChange(ByVal status As String, ByVal classname As String)
        Try
            If Not Me.Created Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ' The page function receives the class name first
                                                 ' and the status text second, the reverse of this
                                                 ' method's parameter order.
                                                 webTicket.IfNotNull(Sub(web) web.Document.InvokeScript("setserverstatus", New String() {classname, status}))
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the contact tags shown in the page: the old ones are cleared first so tags aren't
    ''' duplicated, then each tag is added in list order, then the list is resized. The Tags list is
    ''' read only when the delegate runs, so changes the caller makes before then are visible.
    ''' </summary>
    Public Sub OnContactTagsReceived(ByVal Tags As List(Of String))
        Try
            If Not Me.Created Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ResetContactTags()
                                                 Tags.ForEach(Sub(tag) AddContactTag(tag))
                                                 ResizeContactTags()
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Shows phone, country and local time in the visitor header. The tags are cleared first, then
    ''' SetHeaderInfo is called with an empty string as its first argument.
    ''' </summary>
    Public Sub DisplayContactMoreField(ByVal phone As String, ByVal Optional countryName As String = "", ByVal Optional localTime As String = "")
        Try
            If Not Me.Created Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 ResetContactTags()
                                                 ' DirectCast throws if ObjectForScripting isn't a
                                                 ' DeskScriptHelper, and this happens inside the
                                                 ' queued delegate rather than under this method's
                                                 ' Try.
                                                 Dim script = DirectCast(Me.webTicket.ObjectForScripting, DeskScriptHelper)
                                                 webTicket.IfNotNull(Sub(web) script.SetHeaderInfo("", phone, countryName, localTime))
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The response object is handed to the form's message dispatcher on the UI thread.
    ''' </summary>
    Public Sub OnThreadMessageReceived(ByVal response As Object)
        ' Only queueing the call is guarded; errors thrown by OnMessageReceived itself surface on
        ' the UI thread, outside this Try.
        Try
            If Not Me.Created Then Return
            ' The response object is captured by the closure and passed through unchanged once the
            ' UI thread runs the delegate.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 OnMessageReceived(response)
                                             End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

#End Region

End Class
