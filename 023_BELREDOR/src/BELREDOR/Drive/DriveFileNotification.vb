' Shows a borderless window that hosts an embedded web page listing a locally modified drive file,
' asks whether to upload it back, and also lists server replies about files that already exist. On
' load the form writes a blank page with two hidden lists, injects styles and script into it, adds
' the file from the constructor path and then registers handlers. Server messages can arrive on
' another thread; they are moved to the UI thread, built into list items and passed to page
' functions through InvokeScript. When the window closes, the file keys still listed in the page
' are collected and passed to the version-key update.
Option Explicit On

Imports BELREDOR.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.Server
Imports OM.Packet.protocol.client
Imports System.Collections.Concurrent
Imports BELREDOR.Common.Commands

Namespace BELREDOR.Drive
Public Class DriveFileNotification
    Inherits BELREDOR.Plugin.frmBorder

    ''' <summary>
    ''' Becomes the page's ObjectForScripting, so page script can call back into this form through
    ''' it.
    ''' </summary>
    Private _fileScript As New DriveFileScriptHelper(Me)
    Private _htmlDocument As mshtml.IHTMLDocument2
    Private _filePath As String
    ''' <summary>
    ''' Set by CloseForm. The Escape path collects keys before calling CloseForm, so FormClosed
    ''' checks this flag to avoid collecting a second time; other ways of closing still collect.
    ''' </summary>
    Private _isCloseForm As Boolean

#Region "Initialize"
    ''' <summary>
    ''' The file name in filePath is expected to hold a key, an underscore and then the real name.
    ''' AddModifiedFile splits it on load.
    ''' </summary>
    Sub New(filePath As String)
        InitializeComponent()

        Me.DoubleBuffered = True
        DoubleBufferedToAllControls(Me)
        _filePath = filePath
    End Sub

    Private Sub DriveFileNotification_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Me.KeyPreview = True

            Me.HideMinMaxButton()

            ' Order matters here: the document must exist before styles are injected and before
            ' AddModifiedFile calls page functions. Handlers are attached last, once the page is
            ' ready.
            BrowserControlDocumentWrite()

            AssignStyleSheet(Me.webDrive)
            AddModifiedFile(_filePath)

            AddHandlers()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub BrowserControlDocumentWrite()
        Try
            ' The page is written only when no document exists yet. Navigating to about:blank
            ' gives an empty document that Write can then fill with both hidden containers.
            If Me.webDrive.Document Is Nothing Then
                Dim html As String = String.Format("<html><body>{0}{1}</body></html>", GetFileNotificationHtml(), GetOverwriteFileNotificationHtml())
                Me.webDrive.Navigate("about:blank")
                Me.webDrive.Document.Write(html)
            End If

            If Me.webDrive.ObjectForScripting Is Nothing Then
                Me.webDrive.ObjectForScripting = _fileScript
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub AssignStyleSheet(wBrowser As WebBrowser)
        Try
            Dim browserName As String = wBrowser.Name
            ' Creates a new style sheet at index 0 in the document. Its cssText is set through
            ' late binding because css is declared as Object.
            Dim css As Object = DirectCast(DirectCast(wBrowser.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            css.cssText = HtmlHelper.GetNotificationStyles()

            ' The script goes into the first head element. AddModifiedFile invokes page functions
            ' right after this, so the script must already be in place.
            Dim head As HtmlElement = wBrowser.Document.GetElementsByTagName("head")(0)
            Dim jsElement As HtmlElement = wBrowser.Document.CreateElement("script")
            Dim domElement As mshtml.IHTMLScriptElement = DirectCast(jsElement.DomElement, mshtml.IHTMLScriptElement)
            domElement.text = HtmlHelper.GetNotificationJS
            head.AppendChild(jsElement)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Public Function GetFileNotificationHtml() As String
        Try
            Dim sb As New Text.StringBuilder
            ' Starts hidden with an empty list, and the page script fills it. If an exception
            ' occurs, Nothing is returned and String.Format writes it as an empty string.
            sb.Append("<div id='file-alert-container' class='alert-container file-alert-container' style='display: none;'>")
            sb.AppendFormat("<span class='title'>{0}</span>", ChangeLanguageForText("File contains new changes"))
            sb.Append("<div class='alert-box file-alert-box'>")
            sb.Append("<ul id='file-alert-list' class='file-alert-list'>")
            sb.Append("</ul>")
            sb.Append("</div>")
            sb.Append("</div>")
            Return sb.ToString
        Catch ex As Exception
            Call LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Function GetOverwriteFileNotificationHtml() As String
        Try
            Dim sb As New Text.StringBuilder
            sb.Append("<div id='overwrite-alert-container' class='alert-container overwrite-alert-container' style='display: none;'>")
            sb.AppendFormat("<span class='title'>{0}</span>", ChangeLanguageForText("Drive"))
            sb.Append("<div class='alert-box file-alert-box'>")
            sb.Append("<ul id='overwrite-alert-list' class='file-alert-list'>")
            sb.Append("</ul>")
            sb.Append("</div>")
            sb.Append("</div>")
            Return sb.ToString
        Catch ex As Exception
            Call LogData(ex)
        End Try
        Return Nothing
    End Function

    Private Sub DriveFileNotification_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.Activate()
    End Sub

    Private Sub DriveFileNotification_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    Call CollectAndUpdateVersionKey()
                    Call CloseForm()
                    ' Handled stays False, so the key is not marked as consumed.
                    e.Handled = False
            End Select
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles keys pressed inside the browser, where keyCode 27 is Escape; it mirrors the form's
    ''' KeyDown handler. It returns True normally and False only after a logged exception.
    ''' </summary>
    Private Function WebBrowser_keypress(pEvtObj As mshtml.IHTMLEventObj) As Boolean
        Try
            Select Case pEvtObj.keyCode
                Case 27
                    Call CollectAndUpdateVersionKey()
                    Call CloseForm()
            End Select

            Return True
        Catch ex As Exception
            Call LogData(ex)
        End Try
        Return False
    End Function

    Private Sub DriveFileNotification_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If _isCloseForm = False Then
                CollectAndUpdateVersionKey()
            End If
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region

#Region "Messaging"
    Private Sub OnThreadMessageReceived(msg As protocol.client.Message)
        Try
            ' Messages that arrive before the window handle exists are dropped. BeginInvoke queues
            ' the work on the UI thread without blocking the caller.
            If Me.Created = False Then Return
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Call OnMessageReceived(msg)
                                             End Sub))
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Public Sub OnMessageReceived(msg As protocol.client.Message)
        Try
            ' Only messages that carry the drivemodifyfile attribute are handled. If cmd is
            ' absent, scmd keeps the enum's default value and is matched against that.
            If msg.HasAttribute("drivemodifyfile") = False Then Return
            Dim scmd As CAD
            If msg.HasAttribute("cmd") Then scmd = CInt(msg.GetAttribute("cmd"))

            Select Case scmd
                Case CAD.filealreadyexists : ProcessOverwriteFileAlreadyExists(msg, scmd)
            End Select
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one list item keyed by orghash, with the sender's bare address in fkey. A non-empty
    ''' err gives a single Ok button that sends 'cancel', and the file name then comes from the
    ''' body. A non-empty body gives Yes ('replace') and No ('cancel') buttons. When neither is
    ''' present, nothing is added.
    ''' </summary>
    Private Sub ProcessOverwriteFileAlreadyExists(msg As protocol.client.Message, cmd As CAD)
        Try
            Dim stype As String = msg.GetAttribute("dtype")
            Dim newhash As String = msg.GetAttribute("hash")
            Dim keyhash As String = msg.GetAttribute("orghash")
            Dim errmsg As String = msg.GetAttribute("err")
            Dim rsid As Long
            Dim sb As New Text.StringBuilder
            If msg.HasAttribute("rsid") Then
                ' rsid stays 0 when it is absent or cannot be parsed. It is written unquoted, as a
                ' numeric script argument.
                Long.TryParse(msg.GetAttribute("rsid"), rsid)
            End If
            Dim filename As String = msg.GetAttribute("fname")
            If String.IsNullOrEmpty(errmsg) = False Then
                filename = msg.Body
            End If
            Dim imgSource As String = HtmlHelper.GetExtensionImgString(filename)

            sb.AppendFormat("<li id='o_{0}' fkey='{1}'>", HtmlText(keyhash), HtmlText(msg.From.Bare))
            sb.AppendFormat("<div class='img-name'><img src='{1}' /><span class='file-name'>{0}</span></div>", HtmlText(filename), HtmlText(imgSource))
            If String.IsNullOrEmpty(errmsg) = False Then
                sb.AppendFormat("<span>{0}</span>", HtmlText(errmsg))
                sb.Append("<div class='btn-container'>")
                sb.AppendFormat("<button class='btn btn-closed' type='button' onclick=""actionexistingfile(this,'{0}','cancel','{2}',{3})"">{1}</button>", ScriptText(keyhash), ChangeLanguageForText("Ok"), ScriptText(newhash), rsid)
                sb.Append("</div>")
            ElseIf String.IsNullOrEmpty(msg.Body) = False Then
                sb.AppendFormat("<span>{0}</span>", HtmlText(msg.Body))
                sb.Append("<div class='btn-container'>")
                sb.AppendFormat("<button class='btn btn-success' onclick=""actionexistingfile(this,'{0}','replace','{3}',{4})"">{1}</button><button class='btn btn-closed' type='button' onclick=""actionexistingfile(this,'{0}','cancel','{3}',{4})"">{2}</button>", ScriptText(keyhash), ChangeLanguageForText("Yes"), ChangeLanguageForText("No"), ScriptText(newhash), rsid)
                sb.Append("</div>")
            Else : Exit Sub
            End If
            sb.Append("</li>")
            ' The raw orghash and the built markup are handed to the page function that adds the
            ' item to the overwrite list.
            webDrive.Document.InvokeScript("addoverwritefile", {keyhash, sb.ToString})
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub
#End Region

    Public Sub AddModifiedFile(filePath As String)
        Try
            Dim filename As String = IO.Path.GetFileName(filePath)
            ' The split happens at the first underscore: "ab12_report.docx" gives the key "ab12"
            ' and the name "report.docx". With no underscore, IndexOf returns -1, Substring
            ' throws, the error is logged and no item is added.
            Dim indx As Int16 = filename.IndexOf("_")
            Dim filekey As String = filename.Substring(0, indx)
            filename = filename.Substring(indx + 1)

            Dim sb As New System.Text.StringBuilder
            Dim imgSource As String
            Dim title As String = ModCommon.ChangeLanguageForText("File has changed")
            Dim drvFile As OMDB.DTO.DriveFiles
            Dim roomName As String = String.Empty

            drvFile = ModCommon.OMDB.GetDriveFileByFileKeyOnly(filekey)

            ' A room name is looked up only when a stored record exists and has a room key.
            ' Otherwise the folder line is left out.
            If drvFile IsNot Nothing Then
                If String.IsNullOrEmpty(drvFile.RoomKey) = False Then roomName = User.UserServices.GetChatRoomName(drvFile.RoomKey)
            End If

            imgSource = HtmlHelper.GetExtensionImgString(filename)
            sb.AppendFormat("<li id='{0}'>", HtmlText(filekey))
            sb.Append("<div class='img-name'>")
            sb.AppendFormat("<div class='img-holder'><img src='{0}' /></div>", HtmlText(imgSource))
            sb.Append("<div class='name-holder'>")
            sb.AppendFormat("<div class='name-container'><span class='file-name'>{0}</span><span class='file-progress'></span></div>", HtmlText(filename))
            If String.IsNullOrEmpty(roomName) = False Then
                sb.AppendFormat("<div class='folder-container'><span class='sub-folder'>{0}</span></div>", HtmlText(roomName))
            End If
            sb.Append("</div>")
            sb.Append("</div>")
            sb.AppendFormat("<span>{0}</span>", ChangeLanguageForText("Upload this file back to the server?"))
            sb.Append("<div class='btn-container'>")
            ' Yes calls uploadfile and No calls updateversionkeyandremovefile. Both pass the
            ' escaped key and the clicked button to the page script.
            sb.AppendFormat("<button class='btn btn-success' onclick=""uploadfile(this,'{0}')"">{1}</button><button class='btn btn-closed' type='button' onclick=""updateversionkeyandremovefile(this, '{0}')"">{2}</button>", ScriptText(filekey), ChangeLanguageForText("Yes"), ChangeLanguageForText("No"))
            sb.Append("</div>")
            sb.Append("</li>")

            webDrive.Document.InvokeScript("addexistingfile", {filekey, sb.ToString, title})

            ' The window is resized after the item is added, so the new content is counted.
            Call AdjustHeight()
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Public Sub AdjustHeight()
        Try
            Dim heigthAdjustment As Integer
            ' The page reports its content height. If the value is not numeric, it parses to 0.
            ' For example, a page height of 180 with a 30-pixel title bar gives 180 + 30 + 20 =
            ' 230.
            Integer.TryParse(webDrive.Document.InvokeScript("gettotalheight"), heigthAdjustment)

            heigthAdjustment += pnlTitlebar.Height + 20

            Me.Height = heigthAdjustment
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Private Sub CollectAndUpdateVersionKey()
        Try
            ' During teardown the browser may already be disposed, and then there is nothing to
            ' read.
            If webDrive.IsDisposed Then Return
            Dim key As String = webDrive.Document.InvokeScript("collectallfilekeys")

            If String.IsNullOrEmpty(key) Then Return

            ' The page returns the remaining keys joined by ';', so "k1;k2" becomes {"k1", "k2"}.
            ' An empty result skips the update.
            Call Actions.UpdateVersionKeys(Split(key, ";"))
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

    Public Sub CloseForm()
        Try
            ' The flag is set before Close so that FormClosed skips its own key collection.
            ' Handlers are removed first, so no messages are processed while the form closes.
            _isCloseForm = True

            Call RemoveHandlers()

            Me.Close()
        Catch ex As Exception
            Call LogData("closeNotes", ex)
        End Try
    End Sub

    Private Shared Function HtmlText(value As String) As String
        ' A null value becomes empty. Apostrophes are also encoded because the markup uses
        ' single-quoted attributes.
        If value Is Nothing Then Return String.Empty
        Return System.Net.WebUtility.HtmlEncode(value).Replace("'", "&#39;")
    End Function

    Private Shared Function ScriptText(value As String) As String
        ' CR and LF become \r and \n, so a multi-line value stays a single string literal inside
        ' the script call.
        If value Is Nothing Then Return String.Empty
        ' Backslashes are doubled first, so the escapes added after them are not doubled again.
        ' The result is then HTML-encoded because it sits inside an onclick attribute. For
        ' example, O'Brien becomes O\'Brien, is written as O\&#39;Brien, and is decoded back to
        ' O\'Brien for the script.
        Return HtmlText(value.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n"))
    End Function

    ''' <summary>
    ''' Writes the page body's current markup to the console so the generated HTML can be inspected.
    ''' </summary>
    Private Sub PrintHtml()
        Try
            Console.WriteLine(webDrive.Document.Body.InnerHtml)
        Catch ex As Exception
            Call LogData(ex)
        End Try
    End Sub

End Class
End Namespace
