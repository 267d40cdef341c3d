' Provides a dialog for adding or editing an external calendar by name, address and colour,
' drawing its whole interface as HTML inside a WebBrowser control. The constructor picks the
' calendar key, creating a new one when none is given. Load then writes the markup into a blank
' page, injects the styles and script, attaches the scripting object and fills the fields from
' OtherCalendars. Page buttons call back into the host through window.external, which reaches the
' script helper that holds this form. A theme change appends another stylesheet and resets the
' background colour.
Imports BELREDOR.Common.Modcommon
Imports BELREDOR.Common
Imports mshtml

Public Class AddOtherCalendar
  ''' <summary>
  ''' Assigned as ObjectForScripting, so every window.external call made by the page, such as the
  ''' delete and cancel actions, lands on this helper.
  ''' </summary>
  Private _calendarScript As New CalendarSettingsScriptHelper(Me)
  Private _htmlDocument As IHTMLDocument2

  ''' <summary>
  ''' Looks up the calendar in OtherCalendars; when no key is passed in, a freshly generated ID
  ''' takes its place.
  ''' </summary>
  Public Key As String
  ''' <summary>
  ''' Reset to False on every load and copied from the stored calendar only when one is found.
  ''' </summary>
  Public IsActive As Boolean
  ''' <summary>
  ''' True only when the key was generated here, and it decides whether the page shows the delete
  ''' icon.
  ''' </summary>
  Public IsNew As Boolean

  ''' <summary>
  ''' Initializes new instance of AddOtherCalendar
  ''' </summary>
  Public Sub New(ByVal k As String)
    ' Each step logs its own failure instead of throwing, so a form can open with only part of its
    ' setup done.
    Try
      Me.InitializeComponent()

      Me.SetBackgroundColor()

      Me.SetKey(k)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Private Sub SetKey(ByVal k As String)
    Try
      Me.IsNew = False
      ' Null and empty are treated alike, so EditValues("") starts a new calendar with a new ID.
      If String.IsNullOrEmpty(k) Then
        Me.IsNew = True
        k = Func.GetUniqueAlphaNumericID()
      End If

      Me.Key = k
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Reuses an open form for another calendar by resetting the key and refilling the fields; it
  ''' relies on Load having already written the page and script, since the fields are filled through
  ''' page functions.
  ''' </summary>
  Public Sub EditValues(ByVal k As String)
    Try
      Me.SetKey(k)

      Me.LoadOtherCalendar()
      ' Runs after the fields are filled so the page function works on the loaded values.
      webCalendar.Document.InvokeScript("namefocus")
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Private Sub AddOtherCalendar_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Try
      Me.lblTitle.Text = String.Format("{0} - {1}", ModRemind.ChangeLanguageForText("Other Calendar"), PRODUCT_NAME)
      ' The order matters: the document must exist before styles and script go into its head, and
      ' the script must be in place before LoadOtherCalendar calls its functions.
      Me.BrowserControlDocumentWrite()
      Me.AssignStyleSheet()
      Me.AddHandlers()
      Me.LoadOtherCalendar()

      webCalendar.Document.InvokeScript("namefocus")
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Private Sub SetBackgroundColor()
    Try
      Me.SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR, "")
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Private Sub BrowserControlDocumentWrite()
    Try
      ' The markup is written only once, so a form reused through EditValues keeps its existing
      ' page.
      If webCalendar.Document Is Nothing Then
        Dim html As String = $"<html><body>{Me.GetHtml()}</body></html>"

        webCalendar.Navigate("about:blank")
        ' The blank page provides a document at once, and the markup is written into it directly.
        ' The later steps in Load need the elements and the head to exist right away.
        webCalendar.Document.Write(html)
      End If

      ' Set only once, so reloading the page does not replace the helper.
      If webCalendar.ObjectForScripting Is Nothing Then

        webCalendar.ObjectForScripting = _calendarScript
      End If
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the page as an XML literal whose CDATA sections keep the raw HTML intact, with
  ''' localized text and embedded image sources spliced between them; if an error is logged the
  ''' function returns Nothing and the body is written empty.
  ''' </summary>
  Private Function GetHtml()
    Try
      Dim loadImagePath As String = HtmlHelper.EmbedImageToSourcePath(ModRemind.GetResourceImage("load_20", "load_20_2"), ModRemind.GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
      Dim trashIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png", True)
      Dim trashRedIcon As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png", True)

      Dim html = <html><![CDATA[
  <div>
    <div class="input-row b-border">
      <label class="caption">]]><%= ModRemind.ChangeLanguageForText("Name") %><![CDATA[</label><br />
      <input tabindex="1" class="text-input" id="txtname" ondblclick="javascript: dblclickfocus(this.parentElement.parentElement);" onfocus="javascript: onfocusctrl(this);" onblur="javascript: onblurctrl(this);" type="text">
    </div>
    <div class="input-row b-border nomargin">
      <label class="caption">]]><%= ModRemind.ChangeLanguageForText("Url") %><![CDATA[</label><br>
      <input tabindex="2" class="text-input" id="txturl" ondblclick="javascript: dblclickfocus(this.parentElement.parentElement);" onfocus="javascript: onfocusctrl(this);" onblur="javascript: onblurctrl(this);" type="text">
    </div><br />
    <div class="input-row info">
      ]]><%= ModRemind.ChangeLanguageForText("You can add a calendar using the iCal format by its address") %><![CDATA[
    </div>
    <br />
    <div class="buttons p-top-10">
      <span id="colorpicker" class="color-picker" style="background-color: #de6800;" onclick="showcolorpicker(this, event)">&nbsp;</span>
      <img id="imgdelete" class="delete" onmouseover="changedeleteimg(this)" onmouseout="changedeleteimg(this)" onclick="window.external.DeleteOtherCalendar();"  src="]]><%= trashIcon %><![CDATA[" title="]]><%= ModRemind.ChangeLanguageForText("Delete Calendar") %><![CDATA[">
      <img id="imgload" class="load" src="]]><%= loadImagePath %><![CDATA[">
      <span class="alert" id="status"></span>
      <input class="btn btn-xs btn-success pull-right" id="btnsave" onclick="javascript: saveothercalendar(this);" type="button" value="]]><%= ModRemind.ChangeLanguageForText("Save") %><![CDATA[">
      <input class="btn btn-xs btn-secondary pull-right" id="btncancel" onclick="javascript: window.external.CloseOtherCalendar();" type="button" value="]]><%= ModRemind.ChangeLanguageForText("Cancel") %><![CDATA[">
    </div>
     <div class="bottom" id="color-picker-ddl">
        <div class="arrow-right"></div>
        <ul>
          <li id="F44336"><span class="scolor" style="background-color: #F44336;" onclick="selectcolor(this);"></span></li>
          <li id="E91E63"><span class="scolor" style="background-color: #E91E63;" onclick="selectcolor(this);"></span></li>
          <li id="9C27B0"><span class="scolor" style="background-color: #9C27B0;" onclick="selectcolor(this);"></span></li>
          <li id="673AB7"><span class="scolor" style="background-color: #673AB7;" onclick="selectcolor(this);"></span></li>
          <li id="3F51B5"><span class="scolor" style="background-color: #3F51B5;" onclick="selectcolor(this);"></span></li>
          <li id="2196F3"><span class="scolor" style="background-color: #2196F3;" onclick="selectcolor(this);"></span></li>
          <li id="039BE5"><span class="scolor" style="background-color: #039BE5;" onclick="selectcolor(this);"></span></li>
          <li id="006064"><span class="scolor" style="background-color: #006064;" onclick="selectcolor(this);"></span></li>
          <li id="1B5E20"><span class="scolor" style="background-color: #1B5E20;" onclick="selectcolor(this);"></span></li>
          <li id="827717"><span class="scolor" style="background-color: #827717;" onclick="selectcolor(this);"></span></li>
          <li id="3E2723"><span class="scolor" style="background-color: #3E2723;" onclick="selectcolor(this);"></span></li>
          <li id="616161"><span class="scolor" style="background-color: #616161;" onclick="selectcolor(this);"></span></li>
          <li id="795548"><span class="scolor" style="background-color: #795548;" onclick="selectcolor(this);"></span></li>
          <li id="263238"><span class="scolor" style="background-color: #263238;" onclick="selectcolor(this);"></span></li>
          <li id="546E7A"><span class="scolor" style="background-color: #546E7A;" onclick="selectcolor(this);"></span></li>
          <li id="ff7f50"><span class="scolor" style="background-color: #ff7f50;" onclick="selectcolor(this);"></span></li>
          <li id="dc143c"><span class="scolor" style="background-color: #dc143c;" onclick="selectcolor(this);"></span></li>
          <li id="b8860b"><span class="scolor" style="background-color: #b8860b;" onclick="selectcolor(this);"></span></li>
          <li id="556b2f"><span class="scolor" style="background-color: #556b2f;" onclick="selectcolor(this);"></span></li>
          <li id="2f4f4f"><span class="scolor" style="background-color: #2f4f4f;" onclick="selectcolor(this);"></span></li>
          <li id="cd5c5c"><span class="scolor" style="background-color: #cd5c5c;" onclick="selectcolor(this);"></span></li>
          <li id="581845"><span class="scolor" style="background-color: #581845;" onclick="selectcolor(this);"></span></li>
          <li id="900C3F"><span class="scolor" style="background-color: #900C3F;" onclick="selectcolor(this);"></span></li>
          <li id="C70039"><span class="scolor" style="background-color: #C70039;" onclick="selectcolor(this);"></span></li>
          <li id="6DC8A4"><span class="scolor" style="background-color: #6DC8A4;" onclick="selectcolor(this);"></span></li>
          <li id="AFB33E"><span class="scolor" style="background-color: #AFB33E;" onclick="selectcolor(this);"></span></li>
          <li id="de6800"><span class="scolor" style="background-color: #de6800;" onclick="selectcolor(this);"></span></li>
        </ul>
      </div>
  </div>
             ]]></html>

      ' Value joins the literal's text, so the CDATA pieces and embedded expressions come out as
      ' one plain HTML string.
      Return html.Value
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  Private Sub AssignStyleSheet()
    Try
      ' The base stylesheet goes in at index 0, so any sheets added later come after it and can
      ' override its rules.
      Dim css As IHTMLStyleSheet2 = CType(webCalendar.Document.DomDocument, IHTMLDocument2).createStyleSheet("", 0)

      css.cssText = HtmlHelper.GetOtherCalendarStyles() & vbCrLf &
                    HtmlHelper.GetOtherCalendarSlimScrollBarCSS()

      ' Taking the first head element assumes the page was written synchronously, which
      ' BrowserControlDocumentWrite ensures.
      Dim headElement As HtmlElement = webCalendar.Document.GetElementsByTagName("head")(0)
      Dim scriptElement As HtmlElement = webCalendar.Document.CreateElement("script")
      Dim element = CType(scriptElement.DomElement, IHTMLScriptElement)

      element.text = HtmlHelper.GetOtherCalendarJS() & vbCrLf &
                     HtmlHelper.GetOtherCalendarSlimScrollBarJS()
      headElement.AppendChild(scriptElement)

      ' Adds the theme-dependent sheet last so its rules follow the base styles.
      Me.AppendStyleSheet(Me.webCalendar)
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns quietly when the browser is disposed or has no document. Otherwise it sets the body
  ''' class and appends a new sheet. Each call, including every theme change, adds one more sheet
  ''' rather than replacing an earlier one.
  ''' </summary>
  Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)
    Try
      If wBrowser.IsDisposed Then Return
      If wBrowser.Document Is Nothing Then Return

      Me.SetBodyClassName()
      Dim htmlDocument As IHTMLDocument2 = wBrowser.Document.DomDocument

      ' Using styleSheets.length as the index places the new sheet after all existing ones.
      Dim css As IHTMLStyleSheet2 = htmlDocument.createStyleSheet("", htmlDocument.styleSheets.length)
      Dim strStyle As String = HtmlHelper.GetOtherCalendarSlimScrollBarCSS

      ' In the dark theme the theme CSS comes first and the scroll bar CSS after it, all in this
      ' one sheet.
      If Template.IS_DARK_THEME = True Then
        strStyle = HtmlHelper.GetOtherCalendarThemeCss() & vbCrLf & strStyle
      End If

      css.cssText = strStyle
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  Private Sub SetBodyClassName()
    Try
      Dim bodyClassName As String = String.Empty

      ' In the light theme an empty string is still passed, so the page function always gets one
      ' argument.
      If Template.IS_DARK_THEME Then
        bodyClassName = "dark-theme"
      End If

      webCalendar.Document.InvokeScript("setbodyclassname", New String() {bodyClassName})
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Reapplies the sheet and body class before the form colour so the page and the form switch
  ''' theme together.
  ''' </summary>
  Private Sub OnThemeChange()
    Try
      Me.AppendStyleSheet(webCalendar)
      Me.SetBackgroundColor()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Fills the page from the stored calendar. When no calendar matches the key, name and URL stay
  ''' empty and a random colour is chosen. The delete icon is shown only for a calendar that already
  ''' existed.
  ''' </summary>
  Private Sub LoadOtherCalendar()
    Try
      Me.IsActive = False

      Dim c As UserCalendarDetailArgs = OtherCalendars.GetCalendar(Me.Key)

      ' Passes Not IsNew, so a calendar given by key gets the icon and a newly created one does
      ' not.
      webCalendar.Document.InvokeScript("showdeleteicon", New String() {Func.CBit(Not Me.IsNew)})

      Dim name As String = String.Empty
      Dim url As String = String.Empty
      Dim color As String = String.Empty

      If c IsNot Nothing Then
        name = c.Name
        url = c.URL
        color = c.Color
        Me.IsActive = c.IsActive
      End If

      ' A stored calendar with an empty colour also gets a random one, for example a calendar
      ' saved without any picker choice.
      If String.IsNullOrEmpty(color) Then
        color = Plugin.Func.GetRandomColor()
      End If

      ' The three values go to the page as a string array in the order that loadothercalendar
      ' receives them.
      webCalendar.Document.InvokeScript("loadothercalendar", New String() {name, url, color})
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Key code 27 (Escape) closes the form, and every other key passes through because True is
  ''' returned; if an error is logged, the function ends without a return value, so it yields False.
  ''' </summary>
  Private Function WebBrowser_keypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
    Try
      Select Case pEvtObj.keyCode
        Case 27
          Me.CloseMe()

      End Select

      Return True
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Function

  ''' <summary>
  ''' Close the form
  ''' </summary>
  Public Sub CloseMe()
    Try
      Me.Close()
    Catch ex As Exception
      Func.LogData(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Writes the current body markup to the console.
  ''' </summary>
  Private Sub PrintHtml()
    System.Console.WriteLine(webCalendar.Document.Body.InnerHtml)
  End Sub

  ''' <summary>
  ''' Removes the handlers attached during Load so the closed form no longer receives their events.
  ''' </summary>
  Private Sub AddOtherCalendar_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
    Me.RemoveHandlers()
  End Sub
End Class
