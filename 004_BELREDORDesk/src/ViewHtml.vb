Imports mshtml

Public Class ViewHtml
    Inherits BELREDOR.Plugin.Details

    Private _htmlDocument As IHTMLDocument2

    ''' <summary>
    ''' Each step catches and logs its own errors, so one failure does not stop the form from
    ''' opening. The order matters: a document must exist before the stylesheet and script are
    ''' injected, and handlers are attached only after that. FormClosed removes the handlers again.
    ''' </summary>
    Private Sub ViewHtml_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            SetBGColor()

            SetTitle()

            BrowserControlDocumentWrite()
            AssignStyleSheet()
            SetTemplateColor()
            AddHandlers()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Sub SetTitle(Optional ticketCode As String = "")
        Try
            If Not String.IsNullOrEmpty(ticketCode) Then
                ' For example, code "123" becomes "#123 - ", so the title reads "#123 - View as
                ' HTML - Desk" with both phrases passed through language translation.
                ticketCode = String.Format("#{0} - ", ticketCode)
            End If

            Me.Text = String.Format("{0}{1} - {2}", ticketCode, ChangeLanguageForText("View as HTML"), ChangeLanguageForText("Desk"))
            ' The custom title label mirrors the form caption, so both always show the same text.
            lblTitle.Text = Me.Text
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "Web Browser"
    Sub BrowserControlDocumentWrite()
        Try
            ' An empty html/body skeleton is built only when the browser has no document yet, so
            ' the head and Body lookups below have something to work on.
            If webHtml.Document Is Nothing Then
                Dim html As String = "<html><body></body></html>"
                webHtml.DocumentText = html
                webHtml.Document.Write(html)
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Sub AssignStyleSheet()
        Try
            Dim ctlname As String = webHtml.Name
            ' This adds a new stylesheet at index 0 with no href. It is held as Object, so cssText
            ' below is set through late binding.
            Dim styleSheet As Object = DirectCast(DirectCast(webHtml.Document.DomDocument, IHTMLDocument2).createStyleSheet("", 0), IHTMLStyleSheet2)
            styleSheet.cssText = HtmlHelper.GetViewHtmlCSS()


            ' The script element is filled through mshtml's IHTMLScriptElement.text and then added
            ' to the first head element.
            Dim myHead As HtmlElement = webHtml.Document.GetElementsByTagName("head")(0)
            Dim myScript As HtmlElement = webHtml.Document.CreateElement("script")

            Dim objScriptElement As IHTMLScriptElement = DirectCast(myScript.DomElement, IHTMLScriptElement)
            objScriptElement.text = HtmlHelper.GetViewHtmlJS()

            myHead.AppendChild(myScript)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Set Theme"
    Private Sub OnThemeChange()
        ' Layout is suspended around both recolour steps so the form lays out once after the theme
        ' change.
        Me.SuspendLayout()

        Try
            SetTemplateColor()
            SetBGColor()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

        Me.ResumeLayout()
    End Sub

    Private Sub SetTemplateColor()
        Me.SuspendLayout()
        Try
            Dim isDarkTheme As Boolean = BELREDOR.Common.Template.IS_DARK_THEME
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
        Me.ResumeLayout()

    End Sub

    Sub SetBGColor()
        MyBase.SetBGColor(BELREDOR.Common.Template.IS_DARK_THEME, BELREDOR.Common.Template.ACTIVE_BORDER_COLOR, BELREDOR.Common.Template.POPUP_INACTIVE_BG_COLOR, BELREDOR.Common.Modcommon.FromColor(BELREDOR.Common.Template.ACTIVE_BG_COLOR2))
        ' A padding of 2 keeps child controls two pixels in from the form edge.
        Me.Padding = New Padding(2)
    End Sub
#End Region

    Private Sub WebBrowser_mousedown(ByVal pEvtObj As IHTMLEventObj)
        Try
            Dim target As IHTMLElement = pEvtObj.srcElement
            ' In the MSHTML event object, button value 2 is the right mouse button. The menu opens
            ' at the click point relative to the browser control.
            If pEvtObj.button = 2 Then
                'Right-click
                mnuHTML.Show(webHtml, New Point(pEvtObj.clientX, pEvtObj.clientY))
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Sub AppendHtml(msg As String)
        Try
            ' This replaces the entire body content with msg instead of adding to it. It relies on
            ' Load having created the document.
            webHtml.Document.Body.InnerHtml = msg
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuPrint_Click(sender As Object, e As EventArgs) Handles mnuPrint.Click
        Try
            webHtml.ShowPrintDialog()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Private Sub ViewHtml_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' This undoes the AddHandlers call made in Load, pairing every subscription with its
            ' removal when the form closes.
            RemoveHandlers()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

End Class
