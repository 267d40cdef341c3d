' A form hosting a WebBrowser page where the user enters comments to request approval for a task.
' The public fields (task ID, source and remote server ID) identify the task. Load writes the page
' markup, injects the base stylesheet, script and theme sheet, attaches handlers, then calls
' LoadTask to fetch the task and pass its name into the page script, and finally focuses the
' comments box. The page reaches back into the form through TaskScriptHelper, exposed as
' window.external, for example for Cancel. EditValues reuses the open form for another task, and
' FormClosed detaches the handlers.
Imports BELREDOR.Common
Imports BELREDOR.Plugin

Public Class TaskSubmitForApproval

    ''' <summary>
    ''' LoadTask reads these fields, so they must be set before it runs.
    ''' </summary>
    Public TaskID As Long, Source As String, RemoteServerID As Long
    ''' <summary>
    ''' The helper is created with this form and becomes the page's ObjectForScripting, so page
    ''' buttons can call back into .NET.
    ''' </summary>
    Private _taskScript As New TaskScriptHelper(Me)
    Private _htmlDocument As mshtml.IHTMLDocument

    Public Sub New(ByVal tID As Long, ByVal src As String, ByVal rsID As Long)

        Try
            InitializeComponent()
            SetBackgroundColor()
            SetValues(tID, src, rsID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub SetValues(ByVal tID As Long, ByVal src As String, ByVal rsID As Long)

        Try
            TaskID = tID
            Source = src
            RemoteServerID = rsID
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Public Sub EditValues(ByVal tID As Long, ByVal src As String, ByVal rsID As Long)

        Try
            Me.SetValues(tID, src, rsID)
            ' The comments box is emptied, the task is loaded again and the comments box gets
            ' focus.
            Dim comments As HtmlElement = Me.webTask.Document.GetElementById("txtcomments")
            ' The box is reset to the same empty pre block that GetHtml writes initially.
            If comments IsNot Nothing Then comments.InnerHtml = "<pre></pre>"
            LoadTask()
            ' commentsfocus exists only after AssignStyleSheet has injected the script, so
            ' EditValues needs a form that has already loaded.
            Me.webTask.Document.InvokeScript("commentsfocus")
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub TaskSubmitForApproval_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            lblTitle.Text = String.Format("{0} - {1}", ChangeLanguageForText("Request Task Approval"), PRODUCT_NAME)
            ' The order matters: the document must exist before styles and script are injected,
            ' and the script must be present before LoadTask and commentsfocus call its functions.
            BrowserControlDocumentWrite()
            AssignStyleSheet()
            AddHandlers()
            LoadTask()

            Me.webTask.Document.InvokeScript("commentsfocus")
        Catch exp As Exception
            Func.LogData(exp)
        End Try

    End Sub

    Private Sub SetBackgroundColor()

        Try
            SetBGColor(Template.IS_DARK_THEME, Template.ACTIVE_BG_COLOR, Template.INACTIVE_BG_COLOR, "")
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub BrowserControlDocumentWrite()

        Try
            ' Markup is written only when there is no document yet. GetHtml returns Nothing on
            ' failure, which formats as an empty body.
            If Me.webTask.Document Is Nothing Then

                Dim str As String = String.Format("<html><body>{0}</body></html>", GetHtml())
                Me.webTask.DocumentText = str
                Me.webTask.Document.Write(str)
            End If

            If Me.webTask.ObjectForScripting Is Nothing Then Me.webTask.ObjectForScripting = _taskScript

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Function GetHtml()

        Try
            ' The loader image is embedded as a source path, using one of two image and file
            ' variants passed to the template helpers.
            Dim listImage As String = HtmlHelper.EmbedImageToSourcePath(GetResourceImage("load_20", "load_20_2"), GetTemplateValue("load_20.gif", "load_20_2.gif"))
            ' An XML literal joins CDATA chunks with embedded localized strings, and .Value yields
            ' the plain markup text. EditValues looks up the txtcomments id, and Cancel calls the
            ' scripting object.
            Return <html><![CDATA[
  <div>
    <div class="row">
      <div class="label">]]><%= ChangeLanguageForText("Title") %><![CDATA[: </div>
      <div class="value" id='task-title'></div>
    </div><br />
    <div class="input-row b-border">
      <label class="caption">]]><%= ChangeLanguageForText("Comments") %><![CDATA[:</label><br />
      <div class='form-control text-input text-area text-area-description' id='txtcomments' contentEditable='true' onfocus='javascript: onfocusctrl(this);' onblur='javascript: onblurctrl(this);' onkeydown='oncotenteditabledivkeydown(this, event);'  ondblclick='javascript: dblclickfocus(this);' tabindex='1'><pre></pre></div>
    </div>
    <div class="buttons p-top-10">
      <img id="imgload" class="load" src="]]><%= listImage %><![CDATA[">
      <span class="alert" id="status"></span>
      <input class="btn btn-xs btn-success pull-right" id="btnsave" onclick="javascript: savetasksubmitapproval(this);" type="button" value="]]><%= ChangeLanguageForText("Submit for Approval") %><![CDATA[">
      <input class="btn btn-xs btn-secondary pull-right" id="btncancel" onclick="javascript: window.external.CloseTaskSubmitApproval();" type="button" value="]]><%= ChangeLanguageForText("Cancel") %><![CDATA[">
    </div>
  </div>
             ]]></html>.Value
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    Private Sub AssignStyleSheet()

        Try

            ' Index 0 puts the base styles first, so the theme sheet that AppendStyleSheet adds
            ' later can override them.
            DirectCast(Me.webTask.Document.DomDocument, mshtml.IHTMLDocument).createStyleSheet("", 0).cssText = HtmlHelper.GetTaskSubmitApproalStyles()

            '// Create a script object and Add script into it.
            Dim oHead As HtmlElement = Me.webTask.Document.GetElementsByTagName("head")(0)
            ' The InvokeScript calls in this class (setbodyclassname, loadtasksubmitapproval,
            ' commentsfocus) rely on this injected script.
            Dim oScriptElement As HtmlElement = Me.webTask.Document.CreateElement("script")
            DirectCast(oScriptElement.DomElement, mshtml.IHTMLScriptElement).text = HtmlHelper.GetTaskSubmitApproalJS()
            oHead.AppendChild(oScriptElement)

            ' This runs after the script is appended because SetBodyClassName invokes one of its
            ' functions.
            AppendStyleSheet(Me.webTask)

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub AppendStyleSheet(ByVal wBrowser As WebBrowser)

        Try

            If wBrowser.IsDisposed Then Exit Sub
            If wBrowser.Document Is Nothing Then Exit Sub

            SetBodyClassName()

            Dim myDoc As mshtml.IHTMLDocument = wBrowser.Document.DomDocument
            Dim theStyle As mshtml.IHTMLStyleSheet
            ' Each call adds a new sheet after all existing ones, so its rules win over earlier
            ' sheets of equal specificity. In a light theme the sheet stays empty.
            theStyle = myDoc.createStyleSheet("", myDoc.styleSheets.length)

            If Template.IS_DARK_THEME Then theStyle.cssText = HtmlHelper.GetTaskSubmitApproalThemeCss()

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub SetBodyClassName()

        Try

            Dim bodyClassName As String = String.Empty
            ' An empty class name clears the dark-theme class when the theme is light.
            If Template.IS_DARK_THEME Then bodyClassName = "dark-theme"
            Me.webTask.Document.InvokeScript("setbodyclassname", New String() {bodyClassName})

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The page styling is reapplied first, then the form background, so both follow the current
    ''' theme.
    ''' </summary>
    Private Sub OnThemeChange()

        Try
            AppendStyleSheet(webTask)
            SetBackgroundColor()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Other keys return True so they still reach the form. If an exception occurs, the default
    ''' False is returned.
    ''' </summary>
    Private Function WebBrowser_keypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean

        Try
            Select Case pEvtObj.keyCode
                Case Keys.Escape
                    CloseMe()
                    Exit Select
            End Select
            '//propagate other events to trigger shorcut key events on form.
            Return True
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Function

    Private Sub OnUpdateTaskStatus()
        Try
            ' BeginInvoke lets this be called from a non-UI thread; the close runs later on the
            ' form's own thread.
            BeginInvoke(New MethodInvoker(Sub()
                                              CloseMe()
                                          End Sub))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub LoadTask()

        Try
            Dim args As OTProjectTaskArgs = Nothing
            ' If the lookup fails or returns Nothing, reading TaskName throws, the error is logged
            ' and the title stays empty.
            args = New OTProjectTask().GetProjectTask(OTDB, TaskID, Source, RemoteServerID)
            Me.webTask.Document.InvokeScript("loadtasksubmitapproval", New String() {args.TaskName})

        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Sub CloseMe()
        Try
            Close()
        Catch ex As Exception
            Func.LogData(ex)
        End Try

    End Sub

    Private Sub PrintHtml()
        Console.WriteLine(webTask.Document.Body.InnerHtml)
    End Sub

    Private Sub AddOtherCalendar_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        ' This detaches the handlers attached in Load, however the form is closed.
        RemoveHandlers()

    End Sub

End Class
