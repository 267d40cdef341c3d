Imports System.Text
Imports System.Net

Public Class CannedResponsePopup

#Region "Variables"

  ''' <summary>
  ''' Script helper that BrowserControlDocumentWrite sets as the browser's ObjectForScripting;
  ''' window.external calls in the generated page, such as LoadCRDetail and CloseForm, reach this
  ''' form through it.
  ''' </summary>
  Public CannedResponseScript As CannedResponseScriptHelper = New CannedResponseScriptHelper(Me)

  ''' <summary>
  ''' Raised by InsertReply with the chosen key just before CloseForm runs, so handlers run while
  ''' the form is still open.
  ''' </summary>
  Public Event OnInsertReply(ByVal key As Object)


  ''' <summary>
  ''' Entity ID passed on to DeskActions.GetAttachmentHtml when attachment markup is built for a
  ''' response.
  ''' </summary>
  Private _entityID As String

  Private _htmlDocument As mshtml.IHTMLDocument2

#End Region

#Region "Constructors"

  Public Sub New(entityID As String)

    InitializeComponent()
    _entityID = entityID
    Me.DoubleBuffered = True
    Common.Moddoublebuffer.DoubleBufferedToAllControls(Me)
  End Sub

#End Region

#Region "Form Events"

  Private Sub CannedResponsePopup_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    Try
      ' The page is written first because LoadCannedResponses calls its script functions.
      ' Responses the client already holds are shown at once; otherwise they are requested, and
      ' OnMessageReceived loads them when a GCRL message arrives.
      BrowserControlDocumentWrite()
      AddMessageHandler()
      ChangeLanguage()
      If ModCommon.DCLIENT.IsGotCannedResponse Then
        LoadCannedResponses()
      Else
        DeskActions.RequestCannedResponse()
      End If
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Change Language
  ''' </summary>
  Private Sub ChangeLanguage()

    Try
      'check the is there any language are loaded

      If DeskModule.PLUGIN_HOST.LanguageCount() = 0 Then

        ' With no languages loaded, the form keeps its designer title.
        Exit Sub

      End If

      Me.Text = ModCommon.ChangeLanguageForText("CannedResponsePopup")
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

#End Region

#Region "Sub Routine"

#Region "CannedResponse"

  Public Sub BrowserControlDocumentWrite()

    Try
      ' Markup is written only while the control has no document yet.
      If webCannedResponse.Document Is Nothing Then

        Dim searchImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.search_13, "search_13.png")
        Dim closeImg As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.closegc, "closegc.png")
        ' The page text sits in CDATA so it need not be well-formed XML. Only the image src values
        ' are left outside CDATA, so the embedded expressions insert the image sources.
        Dim xCRWindow As XElement = <html><![CDATA[
<html><body>
  <div class='canned-left'>
    <div id='canned-search'>
      <input type='text' id='canned-search-box' placeholder='Search' onkeyup='javascript:searchcr(this)' onfocus='javascript: searchfocus(this);' onblur='javascript: searchblur(this);'/>
      <img title='Search Desk' class='search-icon ']]> src="<%= searchImg %>" <![CDATA[/>
      <img class='search-close-icon' ]]> src="<%= closeImg %>" <![CDATA[ onclick='javascript: clearsearchvalue();' title='close' />
    </div>
    <div id='canned-response'><ul class='canned-response-list'></ul></div>
  </div>
  <div class='canned-right'>
    <img class='close' ]]> src="<%= closeImg %>" <![CDATA[ title='Close'  onclick='window.external.CloseForm();' />
    <div id='canned-title'></div>
    <div id='canned-detail'></div>
  </div>
  <div class='canned-bottom'>
    <button class='btn btn-xs btn-primary' type='button' onclick='javascript:insertreply();'>Insert Reply</button>
  </div>
</body></html>
]]></html>

        ' Value joins the CDATA text and the inserted image sources into one HTML string, without
        ' the outer literal html element.
        Dim html = xCRWindow.Value

        webCannedResponse.DocumentText = html

        webCannedResponse.Document.Write(html)

      End If

      If webCannedResponse.ObjectForScripting Is Nothing Then

        webCannedResponse.ObjectForScripting = CannedResponseScript

      End If

      AssignStyleSheet(webCannedResponse)

    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Public Sub AssignStyleSheet(ByVal wBrowser As WebBrowser)

    Try

      Dim controlname As String = wBrowser.Name

      ' A new empty stylesheet is created on the live DOM and filled with the canned-response CSS.
      ' It is held as Object, so cssText is resolved late-bound at run time.
      Dim styleSheet As Object = DirectCast(DirectCast(wBrowser.Document.DomDocument(), mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)

      Dim cssstyles As String = HtmlHelper.GetCannedResponseStyles()

      styleSheet.cssText = cssstyles

      ' The script text is set on the underlying mshtml element, and the element is then appended
      ' to the first head element, which makes it part of the live page.
      Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)

      'Load canned response javascript

      Dim scriptEl As HtmlElement = wBrowser.Document.CreateElement("script")

      Dim element As mshtml.IHTMLScriptElement = DirectCast(scriptEl.DomElement, mshtml.IHTMLScriptElement)

      element.text = HtmlHelper.GetCannedResponseJS()

      head.AppendChild(scriptEl)

    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Builds one list item per response, sends all items to the page in a single addcannedresponses
  ''' call, then shows the first response's detail. An empty searchVal lists everything.
  ''' </summary>
  Private Sub LoadCannedResponses(Optional ByVal searchVal As String = "")

    Try

      Dim crs As List(Of CannedResponse) = CannedResponseCollections.GetCannedResponses()

      Dim stbCR As StringBuilder = New StringBuilder

      If Not String.IsNullOrEmpty(searchVal) Then

        ' The title and text are lowercased, and searchVal is compared as passed.
        crs = crs.Where(Function(cr) cr.Title.ToLower().Contains(searchVal) OrElse cr.CannedText.ToLower().Contains(searchVal)).ToList()

      End If

      If crs.Count > 0 Then

        For Each cr As CannedResponse In crs

          Dim crId As String = Convert.ToString(cr.ID)

          ' The ID is encoded twice: JS-escaped for the double-quoted string in onclick, then
          ' attribute-encoded for the single-quoted attribute. For example, a"b becomes a\"b and
          ' then a\&quot;b, which the browser decodes back to a\"b before running the script.
          stbCR.AppendFormat("<li id='{0}' onclick='javascript: window.external.LoadCRDetail(""{1}"")'>{2}</li>", HtmlAttributeEncode(crId), HtmlAttributeEncode(JsStringEncode(crId)), HtmlAttributeEncode(cr.Title))

        Next

      End If

      ' With no matches, an empty string is still sent, which leaves the list empty, and no detail
      ' is loaded.
      webCannedResponse.Document.InvokeScript("addcannedresponses", New String() {stbCR.ToString()})

      If crs.Count > 0 Then

        LoadCannedResponseDetail(crs(0).ID)

      End If

    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Private Shared Function HtmlAttributeEncode(ByVal value As String) As String

    ' Nothing becomes an empty string. Apostrophes are emitted as &#39; for the single-quoted
    ' attributes in the list markup.
    Return WebUtility.HtmlEncode(If(value, String.Empty)).Replace("'", "&#39;")

  End Function

  Private Shared Function JsStringEncode(ByVal value As String) As String

    ' Backslashes are doubled first so that the backslashes added by the later replacements are
    ' not doubled again.
    Return If(value, String.Empty).Replace("\", "\\").Replace("""", "\""").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")

  End Function

  ''' <summary>
  ''' Called for the first list entry and, through the script helper, when a list item is clicked.
  ''' An unknown key changes nothing on the page. Attachment HTML follows the text after a &lt;br
  ''' /&gt; only when the response has photos and GetAttachmentHtml returns non-empty markup.
  ''' </summary>
  Public Sub LoadCannedResponseDetail(ByVal key As String)

    Try
      Dim cr As CannedResponse = CannedResponseCollections.GetCannedResponse(key)

      If cr Is Nothing Then

        Exit Sub

      End If

      Dim attachments As String = String.Empty

      Dim textAppend As String = cr.CannedText

      If cr.CannedResponsePhotos IsNot Nothing AndAlso cr.CannedResponsePhotos.Count > 0 Then

        attachments = DeskActions.GetAttachmentHtml(key, _entityID, String.Empty, cr.UpdatedDate, cr.CannedResponsePhotos, "C")

        If Not String.IsNullOrEmpty(attachments) Then

          textAppend = String.Format("{0}<br />{1}", textAppend, attachments)

        End If

      End If

      webCannedResponse.Document.InvokeScript("addcannedtitledetail", New String() {cr.ID, cr.Title, textAppend})

    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub


  Public Sub OnThreadMessageReceived(ByVal response As Object)

    Try
      ' Before the window handle exists, or once the form is gone, BeginInvoke cannot marshal, so
      ' the message is dropped.
      If Not Me.Created Then

        Exit Sub

      End If

      ' Moves the work onto the form's UI thread, where the WebBrowser control must be accessed.
      Me.BeginInvoke(New MethodInvoker(Sub() OnMessageReceived(response)))

    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Private Sub OnMessageReceived(ByVal response As Object)

    Try
      ' The type is upper-cased, so "gcrl" also matches. GCRL reloads the full unfiltered list and
      ' discards any search in progress.
      Select Case CStr(ModCommon.GetVal(response, "type").ToUpper())

        Case "GCRL"

          LoadCannedResponses()

      End Select
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Public Sub InsertReply(ByVal key As String)

    Try
      RaiseEvent OnInsertReply(key)
      CloseForm()
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub


  Public Sub SearchCannedResponse(ByVal val As String)

    Try
      LoadCannedResponses(val)
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Public Sub CloseForm()

    Me.Close()

  End Sub

#End Region

#End Region

#Region "Form Events"

  Private Sub CannedResponsePopup_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

    Try

      'UnSubscribe Events
      RemoveMessageHandler()
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Sub

  Private Sub webCannedResponse_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles webCannedResponse.PreviewKeyDown
    Try
      Select Case e.KeyCode
        Case Keys.Delete
          ' Clears the search box through the same page function that the search close icon calls.
          webCannedResponse.Document.InvokeScript("clearsearchvalue")
      End Select
    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Escape closes the popup through the same CloseForm that the page's close icon reaches.
  ''' </summary>
  Private Function WebBrowser_keypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean

    Try
      Select Case pEvtObj.keyCode
        Case Keys.Escape
          CloseForm()

      End Select

      Return True

    Catch ex As Exception
      Common.Func.LogData(ex)
    End Try

  End Function

#End Region

End Class
