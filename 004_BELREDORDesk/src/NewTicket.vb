' Builds and drives the form for creating a new ticket, whose whole interface is an HTML page
' written into the webTicket browser control and styled and scripted from this class. The .NET
' side fills the page with localized captions, department and assignee lists and icons, and calls
' named script functions through InvokeScript to update it. Calls from the page reach the
' NewTicketScript object through window.external. Replies from another thread enter at
' OnThreadMessageReceived, move to the UI thread and are routed by their type field to the
' handlers that render contacts, custom fields, canned responses or the save result. Closing is
' checked by CanCloseMe and the CloseTabValidator handler, which ask before unsent content is
' discarded; the isformclose and _isClosingByEsc flags keep the FormClosing handler from asking a
' second time.
Imports System.IO
Imports System.Text
Imports mshtml
Imports BELREDOR.Common

Public Class NewTicket
    Inherits BELREDOR.Plugin.Details

    ''' <summary>
    ''' Set to True only after a save succeeds, just before CloseForm, so that NewTicket_FormClosing
    ''' returns at once and does not run the discard check on a ticket that was already sent.
    ''' </summary>
    Public isformclose As Boolean = False

#Region "Private Variables"

    ''' <summary>
    ''' Assigned as the browser's ObjectForScripting in BrowserControlDocumentWrite, so
    ''' window.external calls in the page, such as CloseMe on the close icon, are handled by this
    ''' helper, which receives this form.
    ''' </summary>
    Public NewTicketScript As New DeskScriptHelper(Me)

    Private _htmlDocument As mshtml.IHTMLDocument2

    ''' <summary>
    ''' Element whose text CopyMessage copies and highlights when there is no selected text; if it
    ''' is Nothing, that copy path does nothing.
    ''' </summary>
    Private _activeElement As HtmlElement

    ''' <summary>
    ''' Holds the most recent canned response that DeskActions parsed successfully; replies that
    ''' fail to parse leave it unchanged.
    ''' </summary>
    Private _cannedResponse As CannedResponse

    ''' <summary>
    ''' Becomes True once CanCloseMe has passed validation, which tells NewTicket_FormClosing that
    ''' the user has already confirmed the close.
    ''' </summary>
    Private _isClosingByEsc As Boolean

#End Region

    Event OnInsertReply(ByVal key As Object)

    Public CannedResponseID As String

    Public Sub New()
      InitializeComponent()
      ' The key identifies this form as the single new-ticket desk that CollectionHelper registers
      ' and later removes.
      Key = NEW_DESK_KEY
      Me.DoubleBuffered = True
      ' Double buffering is applied to every child control as well as the form, to limit flicker
      ' while the browser repaints.
      BELREDOR.Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
      SetTabImage()
      ChangeLanguage()
    End Sub

    ''' <summary>
    ''' Runs when the host fires Initiate. It writes the page, applies the theme and registers this
    ''' form with CollectionHelper only if no new desk is registered yet, so at most one is tracked.
    ''' The FormClosed handler removes it again.
    ''' </summary>
    Private Sub NewTicket_Initiate() Handles Me.Initiate
      Try
        Me.BrowserControlDocumentWrite()
        OnThemeChange()

        ' This check prevents a second registration when Initiate fires again for the same form.
        If (Not CollectionHelper.CheckNewDeskExists()) Then
          CollectionHelper.AddNewDesk(Me)
        End If
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    Private Sub ChangeLanguage()
      Try
        ' With no languages loaded, the title keeps the text set by the designer.
        If (DeskModule.PLUGIN_HOST.LanguageCount() = 0) Then Exit Sub

        Me.Text = ModCommon.ChangeLanguageForText("New Ticket")
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    Private Sub SetTabImage()
      TabImage = My.Resources.desk33
      TabImageName = "desk33.png"
      PluginName = "OutputDesk"
    End Sub

    ''' <summary>
    ''' KeyPreview lets NewTicket_KeyDown see Escape before child controls do. The focusme script
    ''' then puts the caret in the page, and the custom-field request is sent; ProcessCustomFields
    ''' renders that reply into the custom-fields div.
    ''' </summary>
    Private Sub CannedResponsePopup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
      Try
        Me.KeyPreview = True
        AddHandlers()
        webTicket.Document.InvokeScript("focusme")
        DeskActions.GetCustomFields()
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Builds the page only while the browser has no document, so later calls keep what the user
    ''' has typed. The scripting object is still attached if it is missing, and the style sheet and
    ''' script are injected on every call.
    ''' </summary>
    Public Sub BrowserControlDocumentWrite()
      Try
        If webTicket.Document Is Nothing Then
          Dim loadImgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20, "load_20.gif", True)

          Dim bookImgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.book_161, "book_162.png", True)
          Dim bookImgPathb = HtmlHelper.EmbedImageToSourcePath(My.Resources.book_161_blue, "book_162_b.png", True)

          Dim fileSendPath1 = HtmlHelper.EmbedImageToSourcePath(My.Resources.file_send_s, "file_send_s2.png", True)
          Dim fileSendPath2 = HtmlHelper.EmbedImageToSourcePath(My.Resources.file_send_s_blue, "file_send_s2_b.png", True)

          Dim sendPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.send_13, "send_13.png", True)

          ' The return value is not kept; the call only embeds the arrow image so page markup or
          ' script can find it under its file name.
          HtmlHelper.EmbedImageToSourcePath(My.Resources.arrow1s, "arrow1s.png", True)
          Dim desk33Path = HtmlHelper.EmbedImageToSourcePath(My.Resources.desk33, "desk33.png", True)

          ' The host chooses between two image variants for the move-tab and close icons,
          ' presumably according to the theme. The hover image for the close icon has one variant
          ' only.
          Dim moveTabImgPath As String = DeskModule.PLUGIN_HOST.GetEmbedImageToSourcePath("double_arrow_18b", "double_arrow_18w", "double_arrow_18b.png", "double_arrow_18w.png")

          Dim closeImg As String = DeskModule.PLUGIN_HOST.GetEmbedImageToSourcePath("close_18_light", "close_18_dark", "close_18_light.png", "close_18_dark.png")
          Dim closeImgHover As String = DeskModule.PLUGIN_HOST.GetEmbedImageToSourcePath("close_18_red", "close_18_red.png")

          Dim contactDisplaySt As String = String.Empty
          Dim closeDisplay As String = String.Empty

          ' Dark theme swaps in a loader animation that suits the dark background.
          If (Template.IS_DARK_THEME) Then
            loadImgPath = HtmlHelper.EmbedImageToSourcePath(My.Resources.load_20_2, "load_20_2.gif", True)
          End If

          ' Contact users get display:none on the contact section, the assignee row and the canned
          ' response button.
          If (DCLIENT.IsContactUser = True) Then
            contactDisplaySt = "display:none;"
          End If

          ' Outside the default view, the close icon in the header is hidden.
          If DeskModule.PLUGIN_HOST.GetDefaultView() = False Then
            closeDisplay = "display:none;"
          End If

          ' The page is an XML literal in which CDATA blocks hold the raw markup and embedded
          ' expressions insert localized captions, image paths and the option lists. Captions and
          ' paths are inserted as they are, while the department and assignee options come back
          ' already HTML-encoded. Priority options carry the values 1 to 4 for Low through Urgent.
          ' The send button calls sendnewticket, and the reply box, attachment list and
          ' custom-fields div are filled later by script calls from this class.
          Dim strHTML = <html><![CDATA[
<html><body>
  <div>
    ]]><%= Func.GetMoveTabHtml(moveTabImgPath, ModCommon.ChangeLanguageForText("Switch Tab")) %><![CDATA[
    <div class='header-image pull-left'><img src=']]><%= desk33Path %><![CDATA['></div>
    <div class="header">]]><%= ModCommon.ChangeLanguageForText("New Ticket") %><![CDATA[</div>
    <div class='header-icons'>
      <ul>
        <li onmouseover='javascript:pmouseoveroutimage(this,"]]><%= closeImgHover %><![CDATA[");' onmouseout ='javascript:pmouseoveroutimage(this,"]]><%= closeImg %><![CDATA[");' onclick='window.external.CloseMe()' style="]]><%= closeDisplay %><![CDATA[">
          <img title=']]><%= ModCommon.ChangeLanguageForText("Close") & ":" %><![CDATA[' src=']]><%= closeImg %><![CDATA['>
        </li>
      </ul>
    </div>
  </div>
  <div class="new-ticket-container">
	<div id="contact-details" class="contact-details" style="]]><%= contactDisplaySt %><![CDATA[">
    <div class="row">
      <input type="radio" name="contact" id="rdoexitingcontact" checked="checked" onchange="javascript: togglecontact(1);" /><label for="rdoexitingcontact">]]><%= ModCommon.ChangeLanguageForText("Existing Contact") %><![CDATA[</label>
      <input type="radio" name="contact" id="rdonewcontact" class="odd-radio" onchange="javascript: togglecontact(0);" /><label for="rdonewcontact">]]><%= ModCommon.ChangeLanguageForText("New Contact") %><![CDATA[</label>
    </div>
    <div class="row" id="contact-container">
      <div class="caption">]]><%= ModCommon.ChangeLanguageForText("Contact Name/Email/Company") & ":" %><![CDATA[</div>
      <input type="text" id="txtcontactname" onkeyup="oncontactkeyup(this, event);" />
      <div class='popover left' id='au_contact' style='display: none;'>
        <div class='popover-content'><ul class='popover-list'></ul></div>
      </div>
    </div>
    <div class="row">
      <div class="caption">]]><%= ModCommon.ChangeLanguageForText("Name") & ":" %><![CDATA[</div>
      <input type="text" id="txtname" />
    </div>
    <div class="row">
      <div class="caption">]]><%= ModCommon.ChangeLanguageForText("Email") & ":" %><![CDATA[</div>
      <input type="text" id="txtemail" />
    </div>
    <div class="row">
      <div class="caption">]]><%= ModCommon.ChangeLanguageForText("Company") & ":" %><![CDATA[</div>
      <input type="text" id="txtcompany" />
    </div>
		</div>
    <div class="sub-header">
    ]]><%= ModCommon.ChangeLanguageForText("Ticket Details") & ":" %><![CDATA[
      </div>
    <div class="row" style="]]><%= contactDisplaySt %><![CDATA[">
			<div class="caption">]]><%= ModCommon.ChangeLanguageForText("Assignee") & ":" %><![CDATA[</div>
			<div>
				<select id="cboassignee">
					]]><%= GetAssigneeHtml() %><![CDATA[
				</select>
			</div>
    </div>
    <div class="row">
      <div class="caption">]]><%= ModCommon.ChangeLanguageForText("Subject") & ":" %><![CDATA[</div>
      <input type="text" id="txtsubject" />
    </div>
		<div class="row">
			<div class="caption">]]><%= ModCommon.ChangeLanguageForText("Department") & ":" %><![CDATA[</div>
			<div>
				<select id="cbodepartment">
					]]><%= GetDepartmentHtml() %><![CDATA[
				</select>
			</div>
		</div>
		<div class="row">
			<div class="caption">]]><%= ModCommon.ChangeLanguageForText("Priority") & ":" %><![CDATA[</div>
			<div>
				<select id="cbopriority">
          <option value="1">]]><%= ModCommon.ChangeLanguageForText("Low") %><![CDATA[</option>
          <option value="2">]]><%= ModCommon.ChangeLanguageForText("Medium") %><![CDATA[</option>
          <option value="3">]]><%= ModCommon.ChangeLanguageForText("High") %><![CDATA[</option>
          <option value="4">]]><%= ModCommon.ChangeLanguageForText("Urgent") %><![CDATA[</option>
				</select>
			</div>
		</div>
    <div class="row">
      <div class="caption">]]><%= ModCommon.ChangeLanguageForText("Content") & ":" %><![CDATA[</div>
      <div class="reply-box" id="reply-box" style="min-height: 80px; max-height: 52px;" contenteditable="true" onkeydown='onreplyboxkeydown(this, event);'></div>
    </div>
    <div id="reply-attachemnt"><ul class="reply-attachemnt-list"></ul></div>
    <div class="row">
      <ul class="reply-toolbar-items">
        <li class='dropdown-toggle' style=']]><%= contactDisplaySt %><![CDATA['><img onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= bookImgPathb %><![CDATA[");' onmouseout='javascript:mouseoveroutdotimage(this,"]]><%= bookImgPath %><![CDATA[");' onclick='javascript: opencannedresponse(this);' class='dropdown-toggle' src="]]><%= bookImgPath %><![CDATA[" title=']]><%= ModCommon.ChangeLanguageForText("Canned Response") %><![CDATA[' />]]><%= StringHelper.GetCannedResponseHTML("") %><![CDATA[</li>
        <li id='fileattach' onclick='javascript: openattachment();'><img onmouseover='javascript:mouseoveroutdotimage(this,"]]><%= fileSendPath2 %><![CDATA[");' onmouseout='javascript:mouseoveroutdotimage(this,"]]><%= fileSendPath1 %><![CDATA[");' src="]]><%= fileSendPath1 %><![CDATA[" title=']]><%= ModCommon.ChangeLanguageForText("Attach File") %><![CDATA[' /></li>
        <li id="reply-load"><img src="]]><%= loadImgPath %><![CDATA["></li>
      </ul>
    </div>
    <div id="custom-fields"></div>
    <div class="row btn-box">
      <div class="btn-status"><img src="]]><%= loadImgPath %><![CDATA["></div><button id='btn-send' class='btn btn-xs btn-success dropdown-toggle dropdown-status btn-reply btn-reply-]]><%= "C" %><![CDATA[' type='button'  ttype=']]><%= "C" %><![CDATA[' onclick='javascript:sendnewticket();'><img src="]]><%= sendPath %><![CDATA[" style='vertical-align:sub;' /> &nbsp;]]><%= ModCommon.ChangeLanguageForText("Send") %><![CDATA[</button>
    </div>
    <div class="row 
">
    </div>
  </div>
</body></html>
]]></html>

          ' Write the document to the WebBrowser document stream
          Dim str = strHTML.Value
          ' Setting DocumentText starts loading the page. Document was Nothing when this branch
          ' was entered, so the null-conditional Write is skipped, rather than throwing, while the
          ' document is still unavailable.
          webTicket.DocumentText = str
          webTicket.Document?.Write(str)
        End If
        
        ' The scripting object is assigned only once, so later calls keep the same helper
        ' instance.
        If webTicket.ObjectForScripting Is Nothing Then
          webTicket.ObjectForScripting = NewTicketScript
        End If

        AssignStyleSheet(webTicket)

      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Adds the base ticket styles and the ticket script to the given browser's current document.
    ''' The script element is placed in the head so that functions called through InvokeScript in
    ''' this class can be found by name.
    ''' </summary>
    Public Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)
      Try
        Dim webName = wBrowser.Name

        ' Index 0 puts the base sheet first. AppendStyleSheet later adds the theme sheet at the
        ' end of the list, so theme rules come later in the cascade and override base rules of
        ' equal specificity.
        Dim _styleSheet As IHTMLStyleSheet2 = DirectCast(wBrowser.Document.DomDocument, IHTMLDocument2).createStyleSheet("", 0)
        _styleSheet.cssText = HtmlHelper.GetNewTicketStyles()

        Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
        Dim dyamicJavaScript As HtmlElement = wBrowser.Document.CreateElement("script")
        ' The source is set through the MSHTML script interface because HtmlElement has no
        ' property for script text.
        DirectCast(dyamicJavaScript.DomElement, IHTMLScriptElement).text = HtmlHelper.GetNewTicketJS()
        head.AppendChild(dyamicJavaScript)
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Adds the theme CSS as the last style sheet of the document, so it is applied after the base
    ''' styles from AssignStyleSheet. It is called from SetTemplateColor each time the theme is
    ''' applied.
    ''' </summary>
    Private Sub AppendStyleSheet()
      Try
        Dim document As mshtml.IHTMLDocument2 = webTicket.Document.DomDocument
        Dim styleSheet As IHTMLStyleSheet2 = document.createStyleSheet("", document.styleSheets.length)
        styleSheet.cssText = HtmlHelper.GetNewTicketThemeCSS()
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Closing raises FormClosing and FormClosed, so the desk is unregistered before Dispose runs.
    ''' The tab is closed as well only when the inherited _defaultView flag is set.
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
    ''' Undoes the registration made in NewTicket_Initiate and removes the handlers added when the
    ''' form loaded.
    ''' </summary>
    Private Sub CannedResponsePopup_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
      Try
        CollectionHelper.DeleteNewDesk()
        RemoveHandlers()
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Browser key handler: Escape closes the form only if CanCloseMe allows it. Any other key
    ''' returns True without further action.
    ''' </summary>
    Private Function WebBrowser_keypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
      Try
        Select Case (pEvtObj.keyCode)
          Case Keys.Escape
            If (CanCloseMe() = False) Then Exit Function
            CloseForm()
        End Select
        Return True
      Catch ex As Exception
        LogData(ex)
      End Try
    End Function

    ''' <summary>
    ''' May be called from a background thread. BeginInvoke queues the work on the UI thread without
    ''' blocking the caller. It needs a window handle, so nothing is queued until the form has been
    ''' created.
    ''' </summary>
    Private Sub OnThreadMessageReceived(ByVal response As Object)
      Try
        If (Me.Created = False) Then Exit Sub

        BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(response)))
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    Private Sub OnMessageReceived(ByVal response As Object)
      Try
        ' The type is upper-cased before it is matched, so a lower-case code from the sender is
        ' routed the same way. Types that match no case are ignored.
        Dim messageType As String = GetVal(response, "type").ToUpper()
        Select Case messageType
          Case "SAVNEWTIC"
            ProcessSaveNewTicket(response)
          Case "GCRD"
            LoadCannedResponseDetail(response)
          Case "SEARCON"
            ProcessSearchContact(response)
          Case "GTCF"
            ProcessCustomFields(response)
        End Select
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' An empty message means the save succeeded. On success, attachments queued by AddToDoFile are
    ''' uploaded against the new ticket and reply IDs, the mail success action is run and the form
    ''' closes. A non-empty message is passed to the page and the form stays open.
    ''' </summary>
    Private Sub ProcessSaveNewTicket(ByVal response As Object)
      Try
        Dim message As String = GetVal(response, "message")
        Dim replyID As String = GetVal(response, "replyid")
        Dim ticketID As String = GetVal(response, "ticketid")

        If String.IsNullOrEmpty(message) Then
          ' The task is removed before the upload starts, so a later save cannot pick up the same
          ' files. Arg1 holds the paths joined by semicolons, for example "a.txt;b.txt" gives two
          ' files.
          If ToDoTask.CheckTaskExists("NEWTICKETATTACHMENT") Then
            Dim attachmentTask = ToDoTask.GetTask("NEWTICKETATTACHMENT")
            If (attachmentTask IsNot Nothing) Then
              ToDoTask.Remove(attachmentTask)
              Dim files = attachmentTask.Arg1.Split(";"c)
              DeskActions.UploadAllFiles(ticketID, replyID, files)
            End If
          End If
          ' This turns a Nothing message into an empty string, so the script always gets a string
          ' argument.
          message = String.Empty

          DeskActions.SendReplyMailSuccess(replyID)
        End If

        ' The page status is updated in both cases. An empty message tells the script the send
        ' succeeded, and any other text is shown as it is.
        webTicket.Document.InvokeScript("updateticketstatus", New String() {message})

        If String.IsNullOrEmpty(message) Then
          ' Setting the flag first makes NewTicket_FormClosing skip the discard prompt for content
          ' that was just sent.
          isformclose = True
          CloseForm()
        End If
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' A reply that does not parse is ignored. Otherwise the detail is kept, formatted into the
    ''' message text, the reply-box loader is switched off with the argument 0 and the text is
    ''' passed to the assignmessage script.
    ''' </summary>
    Private Sub LoadCannedResponseDetail(ByVal response As Object)
      Try
        Dim cannedResponseDetail = DeskActions.ParseCannedResponseDetail(response)
        If (cannedResponseDetail Is Nothing) Then Exit Sub

        _cannedResponse = cannedResponseDetail
        Dim message = DeskActions.FormCannedResponseMessage(cannedResponseDetail)

        webTicket.Document.InvokeScript("togglereplyload", New String() {0})
        webTicket.Document.InvokeScript("assignmessage", New String() {message})
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Builds one list item per contact and hands the markup to addsearchcontacts; when data is
    ''' Nothing, an empty string is passed. Name, email and company are kept as n, e and c
    ''' attributes on an item whose id is o_ plus the contact ID, and the link text reads
    ''' name&lt;email&gt;.
    ''' </summary>
    Private Sub ProcessSearchContact(ByVal response As Object)
      Try
        Dim data = GetVals(response, "data")
        Dim builder As New StringBuilder()
        With builder
          If (data IsNot Nothing) Then
            Dim contactID As String
            Dim contactName As String
            Dim email As String
            Dim company As String

            For Each contact In data
              contactID = GetVal(contact, "_id")
              contactName = GetVal(contact, "name")
              email = GetVal(contact, "email")
              company = GetVal(contact, "company")
              ' The ID inside the javascript: link is script-escaped first and then HTML-encoded,
              ' because the browser decodes the attribute before it runs the script text. Doing it
              ' in the other order would let a quote in the ID end the string early.
              .AppendFormat("<li id='o_{0}' n='{1}' e='{2}' c='{3}' class='popover-item'><a href='javascript:assigncontact(""{4}"");'>{1}&lt;{2}&gt;</a></li>", HtmlEncode(contactID), _
                            HtmlEncode(contactName), HtmlEncode(email), HtmlEncode(company), HtmlEncode(ScriptStringEncode(contactID)))
            Next
          End If
        End With

        webTicket.Document.InvokeScript("addsearchcontacts", New String() {builder.ToString()})

      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Only fields whose field_code is "cu" are rendered. Each gets a wrapper div carrying its
    ''' type, generated id, name and required flag, which the page script can read when the ticket
    ''' is sent. A field type outside the four cases gets an empty wrapper div.
    ''' </summary>
    Private Sub ProcessCustomFields(ByVal response As Object)
      Try
        Dim data = GetVals(response, "data")
        Dim builder As New StringBuilder()
        Dim fieldcode As String

        If (data IsNot Nothing) Then
          Dim cuCount As Int16 = 0
          Dim Code As String
          Dim fieldname, fieldid, childid As String
          Dim required As Boolean
          Dim childfields As Object
          Dim childcount As Int16


          For Each field In data
            fieldcode = GetVal(field, "field_code")

            If (fieldcode = "cu") Then
              ' The counter grows only for rendered fields, so ids stay consecutive. For example,
              ' the third "cu" field gets customfield3, and its second value gets childfield3_2.
              cuCount = cuCount + 1

              Code = GetVal(field, "field_type")
              fieldname = GetVal(field, "field_name")
              required = CStrToBoolean(GetVal(field, "is_required"))

              fieldid = String.Format("customfield{0}", cuCount)
              builder.AppendFormat("<div class='row' fieldtype='{0}' fieldid='{1}' fieldname='{2}' required='{3}'>", HtmlEncode(Code), fieldid, HtmlEncode(fieldname), CBit(required))
              Select Case Code
                Case "textbox"
                  builder.AppendFormat("<div class='caption'>{0}:</div>", HtmlEncode(fieldname))
                  builder.AppendFormat("<input id='{0}' type='text'>", fieldid)
                Case "dropdown"
                  builder.AppendFormat("<div class='caption'>{0}:</div>", HtmlEncode(fieldname))
                  builder.Append("<div class='dropdown-container'>")
                  builder.AppendFormat("<select id='{0}'>", fieldid)

                  childfields = GetVals(field, "field_values")
                  For Each child In childfields
                    builder.AppendFormat("<option value='{0}'>{0}</option>", HtmlEncode(child.ToString()))
                  Next

                  builder.Append("</select>")
                  builder.Append("</div>")
                Case "option"
                  builder.AppendFormat("<div class='caption cfield-caption'>{0}:</div>", HtmlEncode(fieldname))
                  childfields = GetVals(field, "field_values")
                  childcount = 0
                  For Each child In childfields
                    childcount = childcount + 1
                    childid = String.Format("childfield{0}_{1}", cuCount, childcount)
                    ' All radios share the field id as their name, so only one can be chosen. The
                    ' first is checked so a value is always selected, and later ones get the
                    ' odd-radio class used for spacing.
                    builder.AppendFormat("<input name='{0}' id='{2}' value='{1}' {3} class='{4}' type='radio'><label for='{2}'>{1}</label>", fieldid, HtmlEncode(child.ToString()), childid, IIf(childcount = 1, "checked='checked'", ""),
                                         IIf(childcount > 1, "odd-radio", ""))
                  Next

                Case "checkbox"
                  builder.AppendFormat("<div class='caption cfield-caption'>{0}:</div>", HtmlEncode(fieldname))
                  childfields = GetVals(field, "field_values")
                  childcount = 0
                  For Each child In childfields
                    childcount = childcount + 1
                    childid = String.Format("childfield{0}_{1}", cuCount, childcount)
                    ' Checkboxes share the field id as their name but none is checked at the
                    ' start, so the user may choose any number of them, including none.
                    builder.AppendFormat("<input name='{0}' id='{2}' value='{1}' class='{3}' type='checkbox'><label for='{2}'>{1}</label>", fieldid, HtmlEncode(child.ToString()), childid, IIf(childcount > 1, "odd-radio", ""))
                  Next

              End Select
              builder.Append("</div>")
            End If
          Next
        End If

        webTicket.Document.InvokeScript("addcustomfields", New String() {builder.ToString()})

      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick several files and adds one list item per file to the attachment list. The
    ''' fpath attribute keeps the full path for collectattachments, while the item shows only the
    ''' file name and a remove icon. A cancelled dialog changes nothing.
    ''' </summary>
    Public Function OpenAttachment()
      Try

        Dim Openfiledlg = New OpenFileDialog()
        Openfiledlg.Multiselect = True

        If Openfiledlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

          Dim closeImg = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc, "closegc.png", True)
          Dim builder As New StringBuilder()
          For Each filePath In Openfiledlg.FileNames
            builder.AppendFormat("<li fpath='{0}'>{1} <img src=""{2}"" onclick='javascript: removeattachment(this)' /></li>", HtmlEncode(filePath), HtmlEncode(Path.GetFileName(filePath)), closeImg)
          Next

          webTicket.Document.InvokeScript("addattachment", New String() {builder.ToString()})

        End If
      Catch ex As Exception
        LogData(ex)

      End Try

    End Function

    Private Sub PrintHtml()
      Console.WriteLine(webTicket.Document.Body.InnerHtml)
    End Sub

    ''' <summary>
    ''' Nothing is encoded as an empty string, so callers can pass missing values from a reply
    ''' directly.
    ''' </summary>
    Private Shared Function HtmlEncode(ByVal value As String) As String
      Return System.Net.WebUtility.HtmlEncode(If(value, String.Empty))
    End Function

    Private Shared Function ScriptStringEncode(ByVal value As String) As String
      If (value Is Nothing) Then Return String.Empty
      ' Backslashes are escaped first so that the backslashes added for quotes and line breaks are
      ' not doubled. For example, a"b becomes a\"b, and a line feed becomes \n.
      Return value.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'").Replace(ControlChars.Cr, "\r").Replace(ControlChars.Lf, "\n")
    End Function

    ''' <summary>
    ''' Queues the selected attachment paths as a NEWTICKETATTACHMENT task, which
    ''' ProcessSaveNewTicket uploads once the save succeeds. No task is added when nothing is
    ''' attached.
    ''' </summary>
    Public Sub AddToDoFile()
      Try
        Dim filesString As String = CollectFiles()
        If (String.IsNullOrEmpty(filesString)) Then Exit Sub

        ToDoTask.Add("NEWTICKETATTACHMENT", filesString, String.Empty, Nothing)
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    Private Function CollectFiles() As String
      Try
        Dim files As New StringBuilder()

        ' The script result is appended as text and its last character is dropped. If the script
        ' ends every path with a separator, "a.txt;b.txt;" becomes "a.txt;b.txt", which
        ' ProcessSaveNewTicket splits on ';'.
        files.Append(webTicket.Document.InvokeScript("collectattachments"))
        If (files.Length > 0) Then
          files.Remove(files.Length - 1, 1)
        End If

        Return files.ToString()
      Catch ex As Exception
        LogData(ex)
      End Try
    End Function

#Region "Custom Methods"

    ''' <summary>
    ''' Runs before child controls because KeyPreview is set in the Load handler. Escape closes the
    ''' form only when CanCloseMe allows it, and that call also sets _isClosingByEsc so FormClosing
    ''' does not ask again.
    ''' </summary>
    Private Sub NewTicket_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
      Try
        Select Case (e.KeyCode)
          Case Keys.Escape
            If (CanCloseMe() = False) Then Exit Sub
            CloseForm()
            e.Handled = False
        End Select
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    Private Sub webTicket_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webTicket.PreviewKeyDown
      Try
        ' Shortcuts apply only with Ctrl held and Alt released. Select all, copy and paste go
        ' through script or the clipboard helpers, and the formatting and edit commands go to the
        ' document's ExecCommand.
        If (e.Control AndAlso Not e.Alt) Then
          Select Case (e.KeyCode)
            Case Keys.A
              webTicket.Document.InvokeScript("selectallcontent")
            Case Keys.B
              webTicket.Document.ExecCommand("Bold", False, Nothing)
            Case Keys.C
              CopyMessage()
            Case Keys.I
              webTicket.Document.ExecCommand("Italic", False, Nothing)
            Case Keys.U
              webTicket.Document.ExecCommand("Underline", False, Nothing)
            Case Keys.V
              PasteMessage()
            Case Keys.X
              webTicket.Document.ExecCommand("cut", False, Nothing)
            Case Keys.Z
              webTicket.Document.ExecCommand("undo", False, Nothing)
          End Select
          Exit Sub
        End If
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' When the selection has no text, the text of the active element is copied and that element is
    ''' highlighted. Otherwise the trimmed selection is copied with each pair of blank-line breaks
    ''' merged. Empty results leave the clipboard untouched.
    ''' </summary>
    Private Sub CopyMessage()
      Try
        Dim selectedTextRange As IHTMLTxtRange = DirectCast(DirectCast(webTicket.Document.DomDocument, IHTMLDocument2).selection.createRange, IHTMLTxtRange)

        If (selectedTextRange.text Is Nothing) Then
          If (_activeElement Is Nothing) Then Exit Sub
          Dim message = GetMessageFromElement(_activeElement).Trim()

          If (String.IsNullOrEmpty(message) = False) Then
            Clipboard.Clear()
            Clipboard.SetText(message, TextDataFormat.UnicodeText)
            SelectElemntText(_activeElement.DomElement)
          End If
        Else
          ' Replace runs in one pass over pairs that do not overlap. For example, "a" followed by
          ' two CRLFs and "b" becomes "a", one CRLF, "b"; three CRLFs in a row become two.
          Dim message = selectedTextRange.text.Trim().Replace(ControlChars.CrLf + ControlChars.CrLf, ControlChars.CrLf)
          If (String.IsNullOrEmpty(message) = False) Then
            Clipboard.Clear()
            Clipboard.SetText(message, TextDataFormat.UnicodeText)
          End If
        End If

      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Uses the first child's text when the element has children, otherwise the element's own text.
    ''' A missing text becomes an empty string so callers can call Trim on it.
    ''' </summary>
    Private Function GetMessageFromElement(ByVal ele As HtmlElement) As String
      Try
        Dim message As String


        If (ele.FirstChild IsNot Nothing) Then
          message = ele.FirstChild.InnerText
        Else
          message = ele.InnerText
        End If

        If (message Is Nothing) Then
          message = String.Empty
        End If

        Return message

      Catch ex As Exception
        LogData(ex)
      End Try
    End Function

    ''' <summary>
    ''' Moves a text range onto the element and selects it, so the copied text appears highlighted
    ''' in the page. Errors here are not logged.
    ''' </summary>
    Private Sub SelectElemntText(ByVal element As IHTMLElement)
      Try
        Dim selectedTextRange As IHTMLTxtRange = DirectCast(DirectCast(webTicket.Document.DomDocument, IHTMLDocument2).selection.createRange, IHTMLTxtRange)
        selectedTextRange.moveToElementText(element)
        selectedTextRange.select()
      Catch ex As Exception

      End Try
    End Sub
    ''' <summary>
    ''' Clipboard text is handed to pasteHtmlAtCaret instead of the browser's own paste, so the
    ''' script controls how it is inserted at the caret. An empty clipboard string is ignored.
    ''' </summary>
    Private Sub PasteMessage()
      Try
        If (ContainsClipboardText()) Then
          Dim clipText As String = Clipboard.GetText(TextDataFormat.UnicodeText)
          If (String.IsNullOrEmpty(clipText)) Then Exit Sub

          webTicket.Document.InvokeScript("pasteHtmlAtCaret", New String() {clipText})
        End If
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    Private Function ContainsClipboardText() As Boolean
      Return Clipboard.ContainsText(TextDataFormat.Text)
    End Function

    ''' <summary>
    ''' Builds option tags with the department ID as value and the name as label. It is used both
    ''' for the first page and for RefreshDepartments.
    ''' </summary>
    Private Function GetDepartmentHtml() As String
      Try
        Dim builder As New StringBuilder()
        For Each department In DepartmentCollections.GetDepartments()
          ' Entries named with the localized "All" and "My Tickets" are skipped, so a new ticket
          ' cannot be filed under them.
          If (department.DepartmentName.Equals(ModCommon.ChangeLanguageForText("All")) OrElse department.DepartmentName.Equals(ChangeLanguageForText("My Tickets"))) Then Continue For
          builder.AppendFormat("<option value='{1}'>{0}</option>", HtmlEncode(department.DepartmentName), HtmlEncode(Convert.ToString(department.ID)))
        Next

        Return builder.ToString()
      Catch ex As Exception
        LogData(ex)
      End Try
    End Function

    ''' <summary>
    ''' Builds option tags for operators sorted by name, with each operator's ID as value. The first
    ''' option is the one shown as chosen by default.
    ''' </summary>
    Private Function GetAssigneeHtml() As String
      Try
        Dim builder As New StringBuilder()
        For Each assignee In OperatorCollections.GetOperatorsSortByName()
          builder.AppendFormat("<option value='{1}'>{0}</option>", HtmlEncode(assignee.UserName), HtmlEncode(Convert.ToString(assignee.ID)))
        Next

        Return builder.ToString()
      Catch ex As Exception
        LogData(ex)
      End Try
    End Function

    Private Sub OnThemeChange()
      Try
        SetBGColor()
        Me.SetTemplateColor()
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub
    ''' <summary>
    ''' Builds the body class list and then appends the theme sheet. Dark theme with single-window
    ''' view gives "dark-theme single-view", and single view alone gives " single-view".
    ''' ResumeLayout sits outside the Try, so it still runs after a caught error.
    ''' </summary>
    Private Sub SetTemplateColor()
      SuspendLayout()
      Try
        Dim themes As String = String.Empty

        If (Template.IS_DARK_THEME = True) Then
          themes = "dark-theme"
        End If

        If (DeskModule.PLUGIN_HOST.GetSingleWindowView() = True) Then
          themes &= " single-view"
        End If
        webTicket.Document.InvokeScript("setbodyclassname", New String() {themes})

        AppendStyleSheet()

      Catch ex As Exception
        LogData(ex)
      End Try

      ResumeLayout()
    End Sub

    Public Sub SetBGColor()
      MyBase.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR2, Template.POPUP_INACTIVE_BG_COLOR, "")
    End Sub

    ''' <summary>
    ''' Rebuilds the department options and passes them to the page, which keeps the current page
    ''' and anything already typed.
    ''' </summary>
    Public Sub RefreshDepartments()
      Try
        webTicket.Document.InvokeScript("refreshdepartments", New String() {GetDepartmentHtml()})
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

#End Region

    ''' <summary>
    ''' Runs the same validator the host uses for closing a tab. When it passes, the flag records
    ''' that the close was confirmed. If an error occurs it returns True, so a failure here does not
    ''' block closing.
    ''' </summary>
    Private Function CanCloseMe(Optional ByVal isClosingByEsc As Boolean = True) As Boolean
      Try
        Dim args As New BELREDOR.Plugin.ValidateEventArgs()
        NewTicket_CloseTabValidator(args)
        If (args.IsValid = True) Then
          _isClosingByEsc = isClosingByEsc
        End If
        Return args.IsValid
      Catch ex As Exception
        LogData(ex)
      End Try

      Return True
    End Function

    Private Sub NewTicket_CloseTabValidator(ByVal args As BELREDOR.Plugin.ValidateEventArgs) Handles Me.CloseTabValidator
      Try
        ' The containsmessage script returns "1" when the page holds unsent content. With
        ' ShowAlert set, the user may discard it, and answering No blocks the close. Without
        ' ShowAlert, the close is blocked silently. With no such content, IsValid is left as it
        ' came.
        If (CStr(webTicket.Document.InvokeScript("containsmessage")).Equals("1")) Then
          If (args.ShowAlert = True) Then

            If (MessageBox.Show(ModCommon.ChangeLanguageForText("There is an unsent message. Discard it?"), BELREDOR.Common.Modcommon.PRODUCT_NAME, MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.No) Then
              args.IsValid = False
            End If
          Else
            args.IsValid = False
          End If
        End If
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Validation is skipped after a successful save, in the default view and when a close was
    ''' already confirmed. Otherwise a failed check cancels the close.
    ''' </summary>
    Private Sub NewTicket_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
      Try
        If (isformclose = True) Then Exit Sub

        If (DeskModule.PLUGIN_HOST.GetDefaultView() = True) Then Exit Sub

        If (_isClosingByEsc = False) Then
          If (CanCloseMe() = False) Then
            e.Cancel = True
          End If
        End If
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub

    Private Sub NewTicket_SetMoveTabNotification(ByVal className As String, ByVal newTabCount As Integer, ByVal containsMoreTab As Boolean, ByVal containsNewTab As Boolean) Handles Me.SetMoveTabNotification
      Try
        ' Passes the host's class name and new-tab count to the page's move-tab control; the count
        ' is converted to a string in the argument array.
        webTicket.Document.InvokeScript("setmovetabclassname", New String() {className, newTabCount})
      Catch ex As Exception
        LogData(ex)
      End Try
    End Sub
End Class
