' Shows a search-suggestion menu inside a WebBrowser control on a form that serves a TicketList.
' On load the form writes a bare HTML shell, sets a DeskScriptHelper as the page's scripting
' object, injects CSS and a script, and subscribes to theme changes. Each searchvalue call sorts
' the typed text into categories and pushes the resulting list items into the page through the
' script function setsearchmenu. SetSearchValueToParent hands a chosen value to the TicketList.
' The form closes and disposes itself when it loses focus, and disposal unhooks the theme handler.
Imports System.Text
Imports BELREDOR.Common

Public Class TicketSearch

    ''' <summary>
    ''' The owning list. It is set once in the constructor and receives values through
    ''' SetSearchValueToParent.
    ''' </summary>
    Private _ticketList As TicketList
    ''' <summary>
    ''' Built with this form as its argument and later set as ObjectForScripting, so page script can
    ''' reach it through window.external.
    ''' </summary>
    Private _deskScript As DeskScriptHelper = New DeskScriptHelper(Me)
    Public Sub New(ByVal ticketList As TicketList)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _ticketList = ticketList
    End Sub


    ' Handles TicketSearch.Load
    ' Form Controls and variable initialization
    Private Sub TicketSearch_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' The order matters: AssignStyleSheet reads the document head and DomDocument, so they
        ' must first be created by BrowserControlDocumentWrite.
        Try
            BrowserControlDocumentWrite()
            AssignStyleSheet()
            AddHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Browser Document is made available
    Public Sub BrowserControlDocumentWrite()
        Try
            ' The shell is written only while no document exists, so later calls do not wipe a
            ' menu that is already filled.
            If webSearch.Document Is Nothing Then
                Dim html = String.Format("<html><body>{0}</body></html>", GetSearchMenuHtml())
                webSearch.DocumentText = html
                ' Setting DocumentText loads the page asynchronously, so the same markup is also
                ' written directly. This lets the head and body exist for AssignStyleSheet within
                ' this same Load call.
                webSearch.Document.Write(html)

            End If

            ' The scripting object is assigned only once and stays in place for the life of the
            ' control.
            If webSearch.ObjectForScripting Is Nothing Then
                webSearch.ObjectForScripting = _deskScript
            End If


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Get The Search Menu Height
    ' Call By TicketList.ProcessSearchMsg
    Public Function GetHeight() As Integer
        Try
            Dim height As Integer
            ' The page script reports the menu height. TryParse leaves 0 when the result is
            ' nothing or not numeric; a result of "120" gives 120.
            Integer.TryParse(webSearch.Document.InvokeScript("getsearchmenuheight"), height)
            Return height
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the current body markup to the console.
    ''' </summary>
    Private Sub PrintHtml()
        Try
            Console.WriteLine(webSearch.Document.Body.InnerHtml)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' SearchValue Response from Central
    ' Last Search Done from DeskScriptionHelper
    '   Arguments Cannot Have Space or ' or "
    Public Sub searchvalue(ByVal searchMessage As String)
        Try
            ' Returns without touching the page when the browser is disposed, has no document yet,
            ' or SEARCH_FIELD is true.
            If (webSearch.IsDisposed OrElse webSearch.Document Is Nothing OrElse SEARCH_FIELD) Then Return

            CreateAndAssignSearchMenu(searchMessage)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the chosen value to the owning TicketList through AssignSearchValue.
    ''' </summary>
    Public Sub SetSearchValueToParent(ByVal val As String)
        Try
            _ticketList.AssignSearchValue(val)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty ul with id search-menu for setsearchmenu to fill. On failure it returns "",
    ''' so the html and body tags are still written.
    ''' </summary>
    Private Function GetSearchMenuHtml()
        Try
            Dim content As New StringBuilder()
            content.Append("<div class='search-content'>")
            content.Append("<ul id='search-menu' class='search-menu'>")
            content.Append("</ul>")
            content.Append("</div>")

            Return content.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
        Return ""
    End Function

    ' Assign Style for Browser Body
    ' Called Only Once When Form Created
    Public Sub AssignStyleSheet()
        Try

            ' The base stylesheet goes in at index 0, so theme sheets added later at the end of
            ' the collection override it.
            Dim ss = CType(CType(webSearch.Document.DomDocument, mshtml.IHTMLDocument2).createStyleSheet("", 0), mshtml.IHTMLStyleSheet2)
            ss.cssText = GetSearchTicketCSS()
            Dim head = webSearch.Document.GetElementsByTagName("head")(0)
            Dim script = webSearch.Document.CreateElement("script")
            ' The script text is set through mshtml so its functions, such as setsearchmenu and
            ' getsearchmenuheight, can be called through InvokeScript.
            CType(script.DomElement, mshtml.IHTMLScriptElement).text = GetSearchMenuJS()
            head.AppendChild(script)
            ' Applies the current theme once at startup, after the base CSS and script are in
            ' place.
            AppendStyleSheet()

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    '========================================================================= 
    '''
    ''' Append Style Sheet to The Content.......
    ''' This is Called When Theme Changed
    '''
    Private Sub AppendStyleSheet()
        Try
            If webSearch.IsDisposed OrElse webSearch.Document Is Nothing Then Return

            ' Check Dark Theme 
            Dim styleClassName As String = String.Empty
            ' An empty class name leaves the body on the base styles; "dark-theme" switches the
            ' body class.
            If IS_DARK_THEME Then
                styleClassName = "dark-theme"
            End If
            ' Set Body Class Name
            webSearch.Document.InvokeScript("setbodyclassname", {styleClassName})

            ' ====================================

            Dim htmlDoc = CType(webSearch.Document.DomDocument, mshtml.IHTMLDocument2)
            ' Each call adds a new sheet at index styleSheets.length, the end of the collection,
            ' so it takes precedence over earlier sheets. In the light theme the new sheet stays
            ' empty, so the base CSS applies.
            Dim ss = CType(htmlDoc.createStyleSheet("", htmlDoc.styleSheets.length), mshtml.IHTMLStyleSheet2)
            If IS_DARK_THEME Then
                ss.cssText = GetSearchTicketThemeCSS()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Search the Value and set as Search Menu
    Private Sub CreateAndAssignSearchMenu(searchMessage As String)
        Dim IS_ATTACHMENT As Boolean

        Try
            Dim searchVal = searchMessage
            ' Split on colons; "status:open" gives two parts and takes the prefix branch, where
            ' only the text before the first colon is examined.
            Dim mainSearch = Split(searchVal, ":")
            Dim searchItems = New StringBuilder()

            Dim listSource As String() = {"Email", "Chat", "Web"}

            ' "source:web" yields three Source items with Email active. An unknown prefix such as
            ' "foo:bar" produces no items and sends nothing, but still exits, so the free-text
            ' menu below is not built.
            If mainSearch.Length > 1 Then
                Select Case mainSearch(0).ToLower()
                    Case "status"
                        searchItems.Append(GetSearchLiMenu("Status", "Open", "active"))
                        searchItems.Append(GetSearchLiMenu("Status", "Progress"))
                        searchItems.Append(GetSearchLiMenu("Status", "Pending"))
                        searchItems.Append(GetSearchLiMenu("Status", "Closed"))
                        searchItems.Append(GetSearchLiMenu("Status", "Trash"))
                        searchItems.Append(GetSearchLiMenu("Status", "Spam"))
                    Case "source"
                        searchItems.Append(GetSearchLiMenu("Source", listSource(0).ToLower(), "active"))
                        searchItems.Append(GetSearchLiMenu("Source", listSource(1).ToLower()))
                        searchItems.Append(GetSearchLiMenu("Source", listSource(2).ToLower()))

                End Select

                If searchItems.Length > 0 Then webSearch.Document.InvokeScript("setsearchmenu", {searchItems.ToString()})

                Exit Sub
            End If

            '=====================================


            Dim listStatus As String() = {"Open", "Progress", "Pending", "Closed", "Trash", "Spam"}
            Dim listAttachmentTypeOnly As String() = {"Attachment"}

            Dim listAttachmentFileExtensions As String() = {
                                                             "jpg", "jpeg", "png", "gif", "tiff",
                                                             "doc", "docx", "rtf", "pdf", "txt",
                                                             "xls", "xlsx", "odt", "ods",
                                                             "odp", "zip"}


            ' A value with exactly two slashes, such as "a/b/c", splits into three parts and is
            ' offered as a Date. The "today" and "yesterday" checks are exact and case-sensitive.
            If Split(searchVal, "/").Count = 3 Then
                searchItems.Append(GetSearchLiMenu("Date", searchVal, "active"))
            ElseIf searchVal = "today" Then
                searchItems.Append(GetSearchLiMenu("Date", searchVal, "active"))
            ElseIf searchVal = "yesterday" Then
                searchItems.Append(GetSearchLiMenu("Date", searchVal, "active"))
            ElseIf searchVal.Contains("@") Then
                searchItems.Append(GetSearchLiMenu("From", searchVal, "active"))
            ElseIf Val(searchVal) > 0 Then
                searchItems.Append(GetSearchLiMenu("Ticket#", searchVal, "active"))
            Else
                ' "active" marks only the first item added in this branch; each match clears it.
                ' For "op" with no operator name found, Status "Open" is active and From is plain.
                Dim className = "active"

                ' attachment type only
                If listAttachmentTypeOnly.Where(Function(a) searchVal.StartsWith(a)).Count() > 0 OrElse
                    listAttachmentFileExtensions.Where(Function(f) searchVal.EndsWith(f)).Count() > 0 Then
                    searchItems.Append(GetSearchLiMenu("Attachment", searchVal, className))
                    IS_ATTACHMENT = True
                    className = String.Empty
                End If


                ' Operator of . comma
                Dim opsearch As String = GetOperatorNameOnly(searchVal)
                If Not String.IsNullOrEmpty(opsearch) Then
                    searchItems.Append(GetSearchLiMenu("Operator", opsearch, className))
                    className = String.Empty
                End If

                ' Source
                opsearch = listSource.Where(Function(s) s.StartsWith(searchVal, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
                If Not String.IsNullOrEmpty(opsearch) Then
                    searchItems.Append(GetSearchLiMenu("Source", opsearch, className))
                    className = String.Empty
                End If

                ' Status
                opsearch = listStatus.Where(Function(t) t.StartsWith(searchVal, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
                If Not String.IsNullOrEmpty(opsearch) Then
                    searchItems.Append(GetSearchLiMenu("Status", opsearch, className))
                    className = String.Empty
                End If

                ' The From item is offered for any free text that was not taken as an attachment.
                If Not IS_ATTACHMENT Then searchItems.Append(GetSearchLiMenu("From", searchVal, className))
            End If

            ' Deal, Content and Tag are appended for every non-prefixed search and are never
            ' marked active.
            searchItems.Append(GetSearchLiMenu("Deal", searchVal))
            searchItems.Append(GetSearchLiMenu("Content", searchVal))
            searchItems.Append(GetSearchLiMenu("Tag", searchVal))

            ' "Attachment: Yes" is added only when no Attachment item was added earlier, so the
            ' category appears once.
            If Not IS_ATTACHMENT Then searchItems.Append(GetSearchLiMenu("Attachment", "Yes"))

            webSearch.Document.InvokeScript("setsearchmenu", {searchItems.ToString()})

        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ' Get Search Menu Li String eg <li class="search-item" sval="a{search-value}">
    Private Function GetSearchLiMenu(ByVal searchName As String, ByVal searchValue As String, Optional ByVal className As String = "")
        Try
            Dim content As New StringBuilder()
            ' sval carries the category name, not the typed value. The category and class are
            ' inserted as they are, while the value is HTML-encoded in the span below.
            content.AppendFormat("<li class='search-item {1}' sval='{0}' onmousedown='javascript:searchticket(this);' onkeydown='javascript:searchkeydown(this,e);'>", searchName, className)
            content.AppendFormat("{0}: <span class='search-val'>{1}</span>", searchName, System.Net.WebUtility.HtmlEncode(searchValue))
            content.Append("</li>")

            Return content.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ' Add Handlers for theme change or any events
    Private Sub AddHandlers()
        Try
            ' Template.OnThemeChange is a shared event, so the subscription holds this form until
            ' RemoveHandlers runs on dispose.
            AddHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub RemoveHandlers()
        Try
            RemoveHandler BELREDOR.Common.Template.OnThemeChange, AddressOf OnThemeChange
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub TicketSearch_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        RemoveHandlers()
    End Sub

    Private Sub OnThemeChange()
        ' Layout is suspended while the theme sheet is swapped and resumed even if
        ' AppendStyleSheet throws.
        Me.SuspendLayout()
        Try
            AppendStyleSheet()
        Catch ex As Exception
            LogData(ex)
        End Try
        Me.ResumeLayout()
    End Sub

    ' Close Form
    Public Sub CloseMe()
        Try
            Me.Close()
            ' Disposing raises Disposed, which runs RemoveHandlers and drops the theme
            ' subscription.
            Me.Dispose(True)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ' Form Lose Focus
    Private Sub TicketSearch_LostFocus(sender As Object, e As System.EventArgs) Handles Me.LostFocus
        Try
            ' Any loss of focus closes and disposes the popup, so a new instance is needed to show
            ' it again.
            CloseMe()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
