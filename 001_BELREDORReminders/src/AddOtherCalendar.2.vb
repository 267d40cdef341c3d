' Shows a bordered form where the user enters a name, an iCal address and a color for an extra
' calendar, drawn as an HTML form inside the webCalendar browser control. The constructor fixes
' the calendar key, making a new ID when none is given. Load then writes the page body, injects
' the stylesheets and the page script, attaches handlers and pushes the stored values into the
' page through InvokeScript. The page calls back into the application through the scripting helper
' set as window.external, for example to delete or close. The order matters: the body and the
' script must exist before any InvokeScript call can reach its page function. Every method logs
' its exceptions instead of throwing them.
Imports mshtml

Public Class AddOtherCalendar
    Inherits BELREDOR.Plugin.frmBorder
    ''' <summary>
    ''' The helper gets this form as its owner and becomes the page's window.external in
    ''' BrowserControlDocumentWrite, so the delete and cancel buttons in the markup call into it.
    ''' </summary>
    Private _calendarScript As New CalendarSettingsScriptHelper(Me)
    Private _htmlDocument As IHTMLDocument2

    ''' <summary>
    ''' Identifies the calendar looked up in OtherCalendars; it is set only through SetKey.
    ''' </summary>
    Public Key As String
    ''' <summary>
    ''' Copied from the stored calendar in LoadOtherCalendar, and left False when the key has no
    ''' stored entry.
    ''' </summary>
    Public IsActive As Boolean
    ''' <summary>
    ''' True when the key given was null or empty; LoadOtherCalendar uses it to decide whether the
    ''' page shows the delete icon.
    ''' </summary>
    Public IsNew As Boolean

    ''' <summary>
    ''' An empty or null k opens the form for a new calendar with a generated key. If a step throws,
    ''' the error is logged and the form is still constructed.
    ''' </summary>
    Public Sub New(k As String)
        Try
            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            SetBackgroundColor()
            SetKey(k)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' IsNew is reset on every call, so reusing the form through EditValues clears an earlier new
    ''' state. For example, SetKey("") gives IsNew = True and a generated Key, and SetKey("abc")
    ''' gives IsNew = False and Key = "abc".
    ''' </summary>
    Private Sub SetKey(k As String)
        Try
            IsNew = False

            If (String.IsNullOrEmpty(k)) Then
                IsNew = True
                k = BELREDOR.Common.Func.GetUniqueAlphaNumericID()
            End If
            Key = k
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Points an already loaded form at another calendar without rebuilding the page; it relies on
    ''' Load having already injected the page script that loadothercalendar and namefocus need.
    ''' </summary>
    Public Sub EditValues(k As String)
        Try
            SetKey(k)
            LoadOtherCalendar()
            webCalendar.Document.InvokeScript("namefocus")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The steps run in a fixed order: the body is written first so the stylesheets and the script
    ''' have a document to go into, and the script sits in the head before LoadOtherCalendar and
    ''' namefocus call its functions.
    ''' </summary>
    Private Sub AddOtherCalendar_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            lblTitle.Text = String.Format("{0} - {1}", ModRemind.ChangeLanguageForText("Other Calendar"), BELREDOR.Common.Modcommon.PRODUCT_NAME)

            BrowserControlDocumentWrite()
            AssignStyleSheet()
            AddHandlers()
            LoadOtherCalendar()
            webCalendar.Document.InvokeScript("namefocus")

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub SetBackgroundColor()
        Try
            ' The base class method gets the current theme flag and both template background
            ' colors.
            SetBGColor(BELREDOR.Common.Template.IS_DARK_THEME, BELREDOR.Common.Template.ACTIVE_BG_COLOR, BELREDOR.Common.Template.INACTIVE_BG_COLOR, "")
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "JavaScript"
    ''' <summary>
    ''' Writes markup only when the control has no document yet, so a later call leaves the existing
    ''' page alone. The scripting object is also assigned only once.
    ''' </summary>
    Private Sub BrowserControlDocumentWrite()

        Try
            If webCalendar.Document Is Nothing Then
                Dim str As String = String.Format("<html><body>{0}</body></html>", GetHtml())
                webCalendar.Navigate("about:blank")
                webCalendar.Document.Write(str)
            End If

            If webCalendar.ObjectForScripting Is Nothing Then webCalendar.ObjectForScripting = _calendarScript

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Has no declared return type, so it returns Object. If an exception is thrown it returns
    ''' Nothing, which String.Format in BrowserControlDocumentWrite turns into an empty body.
    ''' </summary>
    Private Function GetHtml()
        Try

            ' The loading image and its file name are chosen per template through ModRemind before
            ' being embedded as an image source.
            Dim imgActive As String = HtmlHelper.EmbedImageToSourcePath(ModRemind.GetResourceImage("load_20", "load_20_2"), ModRemind.GetTemplateValue("load_20.gif", "load_20_2.gif"), True)
            Dim imgDelete As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14, "trash_14.png", True)
            Dim imgDeleteRed As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.trash_14_red, "trash_14_red.png", True)

            ' The root element only collects the nodes. The result is read through Value, so the
            ' html tag itself never appears in the output.
            Dim xdoc As New XElement("html")

            With xdoc
                ' CDATA sections carry literal markup, and the plain strings added between them
                ' (translated captions) become text nodes; Value later joins them in order into
                ' one HTML string.
                .Add(New XCData(vbLf & "  " &
                                 "<div>" & vbLf &
                                 "    <div class=""input-row b-border"">" & vbLf &
                                 "      <label class=""caption"">"))
                .Add(ModRemind.ChangeLanguageForText("Name"))
                .Add(New XCData("</label><br />" & vbLf &
                                 "      <input tabindex=""1"" class=""text-input"" id=""txtname"" ondblclick=""javascript: dblclickfocus(this.parentElement.parentElement);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);"" type=""text"">" & vbLf &
                                 "    </div>" & vbLf &
                                 "    <div class=""input-row b-border nomargin"">" & vbLf &
                                 "      <label class=""caption"">"))
                .Add(ModRemind.ChangeLanguageForText("Url"))
                .Add(New XCData("</label><br>" & vbLf &
                                 "      <input tabindex=""2"" class=""text-input"" id=""txturl"" ondblclick=""javascript: dblclickfocus(this.parentElement.parentElement);"" onfocus=""javascript: onfocusctrl(this);"" onblur=""javascript: onblurctrl(this);"" type=""text"">" & vbLf &
                                 "    </div><br />" & vbLf &
                                 "    <div class=""input-row info"">" & vbLf &
                                 "      "))
                .Add(ModRemind.ChangeLanguageForText("You can add a calendar using the iCal format by its address"))
                ' The colorpicker swatch starts as #de6800, which is also the last palette entry.
                ' Each palette item's id is its color hex without the '#'. Save goes through the
                ' page function saveothercalendar, while delete and cancel call window.external
                ' directly.
                .Add(New XCData(vbLf &
                                 "    </div>" & vbLf &
                                 "    <br />" & vbLf &
                                 "    <div class=""buttons p-top-10"">" & vbLf &
                                 "      <span id=""colorpicker"" class=""color-picker"" style=""background-color: #de6800;"" onclick=""showcolorpicker(this, event)"">&nbsp;</span>" & vbLf &
                                 "      <img id=""imgdelete"" class=""delete"" onmouseover=""changedeleteimg(this)"" onmouseout=""changedeleteimg(this)"" onclick=""window.external.DeleteOtherCalendar();"" " & " src=""" & imgDelete & """" & " title=""" & ModRemind.ChangeLanguageForText("Delete Calendar") & """>" & vbLf &
                                 "      <img id=""imgload"" class=""load"" src=""" & imgActive & """>" & vbLf &
                                 "      <span class=""alert"" id=""status""></span>" & vbLf &
                                 "      <input class=""btn btn-xs btn-success pull-right"" id=""btnsave"" onclick=""javascript: saveothercalendar(this);"" type=""button"" value=""" & ModRemind.ChangeLanguageForText("Save") & """>" & vbLf &
                                 "      <input class=""btn btn-xs btn-secondary pull-right"" id=""btncancel"" onclick=""javascript: window.external.CloseOtherCalendar();"" type=""button"" value=""" & ModRemind.ChangeLanguageForText("Cancel") & """>" & vbLf &
                                 "    </div>" & vbLf &
                                 "     <div class=""bottom"" id=""color-picker-ddl"">" & vbLf &
                                 "        <div class=""arrow-right""></div>" & vbLf &
                                 "        <ul>" & vbLf &
                                 "          <li id=""F44336""><span class=""scolor"" style=""background-color: #F44336;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""E91E63""><span class=""scolor"" style=""background-color: #E91E63;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""9C27B0""><span class=""scolor"" style=""background-color: #9C27B0;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""673AB7""><span class=""scolor"" style=""background-color: #673AB7;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""3F51B5""><span class=""scolor"" style=""background-color: #3F51B5;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""2196F3""><span class=""scolor"" style=""background-color: #2196F3;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""039BE5""><span class=""scolor"" style=""background-color: #039BE5;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""006064""><span class=""scolor"" style=""background-color: #006064;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""1B5E20""><span class=""scolor"" style=""background-color: #1B5E20;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""827717""><span class=""scolor"" style=""background-color: #827717;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""3E2723""><span class=""scolor"" style=""background-color: #3E2723;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""616161""><span class=""scolor"" style=""background-color: #616161;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""795548""><span class=""scolor"" style=""background-color: #795548;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""263238""><span class=""scolor"" style=""background-color: #263238;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""546E7A""><span class=""scolor"" style=""background-color: #546E7A;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""ff7f50""><span class=""scolor"" style=""background-color: #ff7f50;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""dc143c""><span class=""scolor"" style=""background-color: #dc143c;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""b8860b""><span class=""scolor"" style=""background-color: #b8860b;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""556b2f""><span class=""scolor"" style=""background-color: #556b2f;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""2f4f4f""><span class=""scolor"" style=""background-color: #2f4f4f;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""cd5c5c""><span class=""scolor"" style=""background-color: #cd5c5c;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""581845""><span class=""scolor"" style=""background-color: #581845;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""900C3F""><span class=""scolor"" style=""background-color: #900C3F;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""C70039""><span class=""scolor"" style=""background-color: #C70039;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""6DC8A4""><span class=""scolor"" style=""background-color: #6DC8A4;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""AFB33E""><span class=""scolor"" style=""background-color: #AFB33E;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "          <li id=""de6800""><span class=""scolor"" style=""background-color: #de6800;"" onclick=""selectcolor(this);""></span></li>" & vbLf &
                                 "        </ul>" & vbLf &
                                 "      </div>" & vbLf &
                                 "  </div>" & vbLf &
                                 "             "))
            End With
            ' Value joins the text of every child node, both CDATA and plain text, with no
            ' escaping, so the markup comes out exactly as written above.
            Return xdoc.Value
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
    Private Sub AssignStyleSheet()
        Try
            ' The base stylesheet is created at index 0, so the theme sheet that AppendStyleSheet
            ' adds later at the end comes after it and can override it.
            Dim cStyle As IHTMLStyleSheet2 = CType(CType(webCalendar.Document.DomDocument, IHTMLDocument2).createStyleSheet("", 0), IHTMLStyleSheet2)
            cStyle.cssText = HtmlHelper.GetOtherCalendarStyles()

            ' Takes the first head element and appends the page script there; the functions
            ' InvokeScript calls later come from this script.
            Dim head As HtmlElement = webCalendar.Document.GetElementsByTagName("head")(0)
            Dim scriptElement As HtmlElement = webCalendar.Document.CreateElement("script")
            Dim scriptDom As IHTMLScriptElement = scriptElement.DomElement
            scriptDom.text = HtmlHelper.GetOtherCalendarJS()
            head.AppendChild(scriptElement)
            AppendStyleSheet(webCalendar)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Checks for a disposed control or a missing document first because OnThemeChange can also
    ''' reach it. Each call creates one more stylesheet at the end of the list. In the dark theme it
    ''' holds the theme CSS; otherwise it stays empty.
    ''' </summary>
    Private Sub AppendStyleSheet(wBrowser As WebBrowser)
        Try
            If wBrowser.IsDisposed Then Exit Sub
            If wBrowser.Document Is Nothing Then Exit Sub

            ' The body class is set through the page script, so this step depends on
            ' AssignStyleSheet having appended that script already.
            SetBodyClassName()


            Dim htmlDoc As IHTMLDocument2 = wBrowser.Document.DomDocument
            Dim cssStyleSheet As IHTMLStyleSheet2 = htmlDoc.createStyleSheet("", htmlDoc.styleSheets.length)

            If BELREDOR.Common.Template.IS_DARK_THEME Then
                cssStyleSheet.cssText = HtmlHelper.GetOtherCalendarThemeCss()
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub SetBodyClassName()
        Try
            ' The empty string is passed for the light theme, so switching back from dark resets
            ' the body class instead of keeping "dark-theme".
            Dim bodyClassName As String = String.Empty
            If BELREDOR.Common.Template.IS_DARK_THEME Then bodyClassName = "dark-theme"
            webCalendar.Document.InvokeScript("setbodyclassname", {bodyClassName})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Re-applies the theme to the page and the form background after a theme switch, without
    ''' rebuilding the page content.
    ''' </summary>
    Private Sub OnThemeChange()
        Try
            AppendStyleSheet(webCalendar)
            SetBackgroundColor()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    Private Sub LoadOtherCalendar()
        Try
            ' Reset before the lookup so that a key with no stored calendar leaves the form
            ' inactive.
            IsActive = False
            Dim obj As UserCalendarDetailArgs = OtherCalendars.GetCalendar(Key)

            ' The delete icon is shown only for existing calendars: the flag is built from Not
            ' IsNew, converted by CBit and passed as a string.
            webCalendar.Document.InvokeScript("showdeleteicon", {CStr(BELREDOR.Common.Func.CBit(Not IsNew))})

            Dim name As String = String.Empty
            Dim url As String = String.Empty
            Dim color As String = String.Empty

            If (obj IsNot Nothing) Then
                name = obj.Name
                url = obj.URL
                color = obj.Color
                IsActive = obj.IsActive
            End If

            ' A calendar with no stored color, including every new one, is given a random color
            ' from the plugin helper.
            If String.IsNullOrEmpty(color) Then
                color = BELREDOR.Plugin.Func.GetRandomColor()
            End If

            ' Sends the name, address and color to the page function loadothercalendar; for a key
            ' with no entry these are empty strings plus the random color.
            webCalendar.Document.InvokeScript("loadothercalendar", {name, url, color})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Closes the form when Escape is pressed. It returns True so other handlers still run; if an
    ''' exception is thrown, the function returns the default False.
    ''' </summary>
    Private Function WebBrowser_keypress(ByVal pEvtObj As IHTMLEventObj) As Boolean
        Try
            Select Case pEvtObj.keyCode
                Case System.Windows.Forms.Keys.Escape
                    CloseMe()
            End Select

            Return True 'Returning True allow the other events to run, if needed.
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' A public wrapper around Close that logs any failure; the FormClosed handler then removes the
    ''' handlers.
    ''' </summary>
    Public Sub CloseMe()
        Try
            Me.Close()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the current body markup to the console so the generated page can be inspected.
    ''' </summary>
    Private Sub PrintHtml()
        Console.WriteLine(webCalendar.Document.Body.InnerHtml)
    End Sub
    ''' <summary>
    ''' Undoes what AddHandlers attached during Load once the form has closed.
    ''' </summary>
    Private Sub AddOtherCalendar_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandlers()
    End Sub
End Class
