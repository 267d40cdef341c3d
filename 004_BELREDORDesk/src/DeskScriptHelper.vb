Imports System.Security.Permissions
Imports System.Runtime.InteropServices

<System.Runtime.InteropServices.ComVisible(True)> _
<PermissionSetAttribute(SecurityAction.Demand, Name:="FullTrust")> _
Partial Public NotInheritable Class DeskScriptHelper
    ''' <summary>
    ''' Only one of these three fields is set per instance, by whichever constructor ran; the other
    ''' two stay Nothing. A method that reads a field its constructor did not set throws
    ''' NullReferenceException, and the method's Catch logs it.
    ''' </summary>
    Private _tDetail As BELREDOR.Desk.TicketDetail
    Private _nTicket As BELREDOR.Desk.NewTicket
    Private _tSearch As BELREDOR.Desk.TicketSearch

    ''' <summary>
    ''' Constructor for a ticket detail view. Most methods below read _tDetail, so they only work on
    ''' a helper built this way.
    ''' </summary>
    Public Sub New(ByVal tDetail As BELREDOR.Desk.TicketDetail)
        Me._tDetail = tDetail
    End Sub

    ''' <summary>
    ''' Constructor for the new-ticket form. SendNewTicket, AssignCannedResponseForNewTicket,
    ''' NewTicketOpenAttachment and the first branch of CloseMe use _nTicket.
    ''' </summary>
    Public Sub New(ByVal nTicket As BELREDOR.Desk.NewTicket)
        Me._nTicket = nTicket
    End Sub

    ''' <summary>
    ''' Constructor for the search form. SearchTicket is the only method that reads _tSearch, and it
    ''' checks it for Nothing first.
    ''' </summary>
    Public Sub New(ByVal tSearch As BELREDOR.Desk.TicketSearch)
        Me._tSearch = tSearch
    End Sub

    ''' <summary>
    ''' The class is ComVisible, so its public methods can be reached through COM. Each one does its
    ''' work inside Try and logs any exception instead of passing it back to the caller.
    ''' </summary>
    Public Sub MoveToNextTab()
        Try
            DeskModule.PLUGIN_HOST.MoveToNextTab()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub undoreplybox()
        Try
            _tDetail.undoreplybox()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub StopImproveReply()
        Try
            _tDetail.StopImproveReply()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ticketselectionchange()
        Try
            _tDetail.webticketselectionchange()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeStatus(ByVal status As String)
        Try
            _tDetail.ChangeStatus(status)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SendSubjectEdit(ByVal subject As String, ByVal id As String)
        Try
            BELREDOR.Desk.DeskActions.SendSubject(subject, id)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The code gets a prefix before it goes to the clipboard: code "123" puts the text OD#123
    ''' there.
    ''' </summary>
    Public Sub CopyTicketCode(ByVal code As String)
        Try
            Clipboard.SetData(DataFormats.Text, String.Format("OD#{0}", code))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeAssignee(ByVal operatorID As String)
        Try
            _tDetail.ChangeAssignee(operatorID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The department change is sent first, then the sub-department list is shown for the new ID.
    ''' If sending throws, the list is not refreshed.
    ''' </summary>
    Public Sub ChangeDepartment(ByVal departmentID As String)
        Try
            BELREDOR.Desk.DeskActions.SendDepartment(_tDetail.TicketID, departmentID)
            _tDetail.DisplaySubDepartments(departmentID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same SendDepartment call as ChangeDepartment, but leaves the sub-department display
    ''' as it is.
    ''' </summary>
    Public Sub ChangeSubDepartment(ByVal departmentID As String)
        Try
            BELREDOR.Desk.DeskActions.SendDepartment(_tDetail.TicketID, departmentID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ChangeProduct(ByVal productID As String)
        Try
            BELREDOR.Desk.DeskActions.SendProduct(_tDetail.TicketID, productID)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub debug1(ByVal followers As String)
        Try
            BELREDOR.Common.Func.LogData(followers)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub DebugPrint(ByVal msg As String)
        Try
            Console.WriteLine(msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' followers is a ';'-separated list of name||address pairs: "A||a;B||b" gives two entries.
    ''' Empty items from a trailing or doubled ';' are skipped, so an empty string sends an empty
    ''' list. Parts after the second '||' part are ignored. An item without "||" has no arr(1); the
    ''' index throws, the whole call is logged, and nothing is sent.
    ''' </summary>
    Public Sub ChangeFollowers(ByVal followers As String)
        Try
            Dim lineArr() As String = followers.Split(New Char() {";"c})
            Dim arr() As String
            Dim emails As New List(Of SendTicketEmail)

            For Each item As String In lineArr
                If Not String.IsNullOrEmpty(item) Then
                    arr = Split(item, "||")
                    emails.Add(New SendTicketEmail With {.name = arr(0), .address = arr(1)})
                End If
            Next

            BELREDOR.Desk.DeskActions.SendFollowers(_tDetail.TicketID, emails)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowMorelog(ByVal ticketID As String, ByVal pageNo As Short)
        Try
            _tDetail.RequestMoreMessages()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub OnScroll()
        Try
            ' Scroll calls that arrive after the detail form is disposed, or on a helper with no
            ' detail form, do nothing instead of starting the timer.
            If _tDetail IsNot Nothing AndAlso Not _tDetail.IsDisposed Then
                _tDetail.StartPreviousMessageTimer()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only absolute http, https or mailto URLs reach Process.Start; anything else, such as a
    ''' relative path or another scheme, returns silently. Process.Start gets the original string,
    ''' not the parsed Uri.
    ''' </summary>
    Public Sub OpenURL(ByVal url As String)
        Try
            Dim target As Uri = Nothing
            ' http and https are tried first, on the trimmed text. Otherwise the untrimmed string
            ' must parse as an absolute URI whose scheme is mailto.
            If Not TryGetWebUri(url, target) Then
                If Not Uri.TryCreate(url, UriKind.Absolute, target) OrElse target.Scheme <> Uri.UriSchemeMailto Then Exit Sub
            End If

            Process.Start(url)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An http(s) file is downloaded once into a folder made for its URL, and the local copy is
    ''' opened. The URL itself is opened instead when no cache path can be formed, when the
    ''' extension is runnable, or when no file exists after the download. If the download throws,
    ''' the exception is logged and nothing is opened.
    ''' </summary>
    Public Sub DownloadAndOpenURL(ByVal url As String)
        Try
            Dim target As Uri = Nothing
            If Not TryGetWebUri(url, target) Then Exit Sub

            Dim filePath As String = GetAttachmentCachePath(target)
            ' A file that runs a program when opened is not fetched and started here: its link goes to the browser.
            If filePath IsNot Nothing AndAlso RunnableExtensions.Contains(IO.Path.GetExtension(filePath).ToLowerInvariant()) Then filePath = Nothing

            ' A file already cached for the same URL is reused and not downloaded again.
            If filePath IsNot Nothing AndAlso Not IO.File.Exists(filePath) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(filePath))
                ' Called just before the WebClient is created, so whatever it sets is in place for
                ' this download.
                BELREDOR.Common.Modcommon.SetSecurityProtocol()
                Using wc As New System.Net.WebClient
                    wc.DownloadFile(url, filePath)
                End Using
            End If

            ' Checked again after the download; only a file that actually exists replaces the URL
            ' passed to Process.Start.
            If filePath IsNot Nothing AndAlso IO.File.Exists(filePath) Then
                url = filePath
            End If

            Process.Start(url)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each ';'-separated entry is passed to OpenURL, not DownloadAndOpenURL, so entries other than
    ''' http, https or mailto are skipped. OpenURL catches its own exceptions, so a failing entry
    ''' does not stop the loop.
    ''' </summary>
    Public Sub DownloadAllAttachments(ByVal files As String)
        Try
            If String.IsNullOrEmpty(files) Then Exit Sub

            Dim lineArr() As String = files.Split(New Char() {";"c})
            For Each line In lineArr
                If Not String.IsNullOrEmpty(line) Then
                    OpenURL(line)
                End If
            Next
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SendMessage(ByVal status As String, ByVal msg As String)
        Try
            ' The message is dropped when it is empty or when StripHtmlTagsOnly leaves only
            ' whitespace; the unstripped msg is what gets sent.
            If String.IsNullOrEmpty(msg) OrElse String.IsNullOrEmpty(BELREDOR.Desk.StringHelper.StripHtmlTagsOnly(msg).Trim) Then Exit Sub
            _tDetail.SendTicket(status, msg)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenAttachment()
        Try
            _tDetail.OpenAttachment()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignCannedResponse(ByVal key As String)
        Try
            ' The key is stored on the detail form first, then the detail is requested; the
            ' request itself is given only the key.
            _tDetail.CannedResponseID = key
            DeskActions.RequestCannedResponseDetail(key)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddTag(ByVal tag As String)
        Try
            Dim tags As New List(Of String)
            tags.Add(tag)

            ' AddTag and RemoveTag differ only in the code string passed to SendTag, and each
            ' sends a one-item list.
            DeskActions.SendTag(_tDetail.TicketID, "STT", tags)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub RemoveTag(ByVal tag As String)
        Try
            Dim tags As New List(Of String)
            tags.Add(tag)

            DeskActions.SendTag(_tDetail.TicketID, "RTT", tags)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AddContactTag(ByVal tag As String)
        Try
            Dim tags As New List(Of String)
            tags.Add(tag)

            ' Contact tags are keyed by VisitorID, not TicketID. AddContactTag and
            ' RemoveContactTag differ only in the code string.
            DeskActions.SendContactTag(_tDetail.VisitorID, "SCT", tags)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub RemoveContactTag(ByVal tag As String)
        Try
            Dim tags As New List(Of String)
            tags.Add(tag)

            DeskActions.SendContactTag(_tDetail.VisitorID, "RCT", tags)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub RequestContactsRecentTickets(ByVal pageno As Short)
        Try
            ' With VisitorID known, recent tickets and contact tags are requested and the entry
            ' under this key is removed. Otherwise the request is stored under the key instead:
            ' TicketID 42 and page 2 give key GCONT_42 with values "42" and "2".
            Dim key As String = String.Format("GCONT_{0}", _tDetail.TicketID)
            If Not String.IsNullOrEmpty(_tDetail.VisitorID) Then
                DeskActions.RequestRecentTickets(_tDetail.TicketID, _tDetail.VisitorID, pageno)
                DeskActions.RequestRecentContactTags(_tDetail.TicketID, _tDetail.FromEmail)
                ToDoTask.Remove(key)
            Else
                ToDoTask.Add(key, _tDetail.TicketID, CStr(pageno), Nothing)
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenTicket(ByVal ticketID As String)
        Try
            DeskActions.OpenTicketDetailIfNotExists(ticketID, True)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SaveVisitorInfoWidth(ByVal classname As String, ByVal w As String)
        Try
            ' Only class names containing "ticket-info" are saved, and the width is stored as the
            ' given text. If Load returns Nothing, a new TicketConfig with just this width set is
            ' saved.
            If Not classname.Contains("ticket-info") Then Return

            Dim ticketConfig As TicketConfig = TicketConfigHelper.Load()
            If ticketConfig Is Nothing Then
                ticketConfig = New TicketConfig
            End If

            ticketConfig.VisitorInfoWidth = w
            TicketConfigHelper.Save(ticketConfig)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SaveSignature(ByVal val As String)
        Try
            ' val must be numeric text: "1" becomes 1 before CBoolean. Non-numeric text makes CInt
            ' throw, which is logged, and nothing is saved.
            TicketConfigHelper.SaveSignature(BELREDOR.Common.Func.CBoolean(CInt(val)))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub UpdateMergeTicketTitle()
        Try
            ' Builds two localized captions, such as "Merge ticket 123 with" and "Tickets related
            ' to" plus FromEmail. They are passed to the page function updatemergetickettitle
            ' together with OtherTicketsCount as text.
            Dim mergeticketFirstValue As String = String.Format(ChangeLanguageForText("Merge ticket") & " {0} " & ChangeLanguageForText("with"), _tDetail.TicketCode)
            Dim mergeticketSecondValue As String = String.Format(ChangeLanguageForText("Tickets related to") & " {0}", _tDetail.FromEmail)
            _tDetail.webTicket.Document.InvokeScript("updatemergetickettitle", New String() {mergeticketFirstValue, mergeticketSecondValue, CStr(_tDetail.OtherTicketsCount)})
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' type and svalue have no declared type, so they arrive as Object and are joined as
    ''' type:svalue, e.g. "email:x". The shared SEARCH_FIELD values are set whether or not a search
    ''' form exists, and the flag is set last.
    ''' </summary>
    Public Sub SearchTicket(ByVal type, ByVal svalue)
        Try
            If _tSearch IsNot Nothing Then
                _tSearch.SetSearchValueToParent(type & ":" & svalue)
                _tSearch.Close()
            End If

            SEARCH_FIELD_TYPE = type
            SEARCH_FIELD_VAL = svalue
            SEARCH_FIELD = True
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub MergeTicket()
        Try
            DeskActions.RequestMergeTickets(_tDetail.TicketCode, _tDetail.FromEmail)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SaveMergeTicket(ByVal mergeTicketValue As String)
        Try
            If String.IsNullOrEmpty(mergeTicketValue) Then Exit Sub

            ' The value holds '||'-separated parts. Parts 0, 1 and 2 go to SendMergeTicket in
            ' first, third and last position, around this ticket's ID, code and source. Fewer than
            ' three parts throws, and the exception is logged.
            Dim arr() As String = Split(mergeTicketValue, "||")
            DeskActions.SendMergeTicket(arr(0), _tDetail.TicketID, arr(1), _tDetail.TicketCode, _tDetail.Source, arr(2))
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub CloseMergeTicket()
        Try
            ' Only resets the shared merge page count to 0; no request is sent.
            DCLIENT.MergeTicketPageCount = 0
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SetLastManualSelectedTab(ByVal tab As String)
        Try
            _tDetail.LastManualSelectTab = tab
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub ShowViewHtmlForm(ByVal id As String)
        Try
            _tDetail.ShowViewHtmlForm(id)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub CloseMe()
        Try
            ' _nTicket is checked first, so a helper built for a new ticket closes that form; any
            ' other helper closes the detail form.
            If _nTicket IsNot Nothing Then
                _nTicket.CloseForm()
            Else
                _tDetail.CloseForm()
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub OpenScreenShareInNewTab(ByVal url As String)
        Try
            If String.IsNullOrEmpty(url) Then Exit Sub

            Dim target As Uri = Nothing
            ' Only http or https URLs are opened, always with chrome.exe and the parsed
            ' AbsoluteUri. If that program cannot be started, the exception is logged.
            If Not TryGetWebUri(url, target) Then Exit Sub

            System.Diagnostics.Process.Start("chrome.exe", target.AbsoluteUri)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#Region "new ticket"

    Public Sub SendNewTicket(ByVal contactID As String, ByVal name As String, ByVal email As String, ByVal company As String, ByVal assigneeID As String, ByVal subject As String, ByVal content As String, ByVal department As String, ByVal priority As String, ByVal customfields As String)
        Try
            ' AddToDoFile runs before the ticket is sent; if it throws, AddNewTicket is never
            ' reached.
            _nTicket.AddToDoFile()
            DeskActions.AddNewTicket(contactID, name, email, company, assigneeID, subject, content, department, priority, customfields)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub AssignCannedResponseForNewTicket(ByVal key As String)
        Try
            ' Same order as AssignCannedResponse, but the key is stored on the new-ticket form.
            _nTicket.CannedResponseID = key
            DeskActions.RequestCannedResponseDetail(key)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub NewTicketOpenAttachment()
        Try
            _nTicket.OpenAttachment()
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SearchContact(ByVal searchVal As String)
        Try
            DeskActions.SendSearchContact(searchVal)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Some word is hardcord. ex "Edit" and "View", this function canchange the language.
    ''' </summary>
    ''' <param name="st"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChangeLanguage(ByVal st As String) As String
        Try
            ' If an exception is caught, the Function reaches End Function without a Return and
            ' yields Nothing.
            Return ModCommon.ChangeLanguageForText(st)
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Function

    Private Sub TestHTML()
        Console.WriteLine(_tDetail.webTicket.Document.Body.InnerHtml)
    End Sub

    ''' <summary>
    ''' Compared against a lowercased extension, so entries must stay lowercase and keep their
    ''' leading dot.
    ''' </summary>
    Private Shared ReadOnly RunnableExtensions As String() = {".exe", ".com", ".scr", ".pif", ".bat", ".cmd", ".msi", ".msp", ".vbs", ".vbe", ".js", ".jse", ".wsf", ".wsh", ".ps1", ".hta", ".cpl", ".msc", ".jar", ".lnk", ".reg"}

    Private Shared Function GetAttachmentCachePath(ByVal target As Uri) As String
        ' The last segment is unescaped first, so %20 becomes a space, and a trailing '/' is
        ' removed.
        Dim fileName As String = Uri.UnescapeDataString(target.Segments(target.Segments.Length - 1)).TrimEnd("/"c)
        ' Characters invalid in file names, including a '/' or '\' produced by unescaping, become
        ' '_', so the name cannot add folders to the path.
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            fileName = fileName.Replace(c, "_"c)
        Next
        ' Trailing dots are trimmed, so a segment of ".." becomes empty and the function returns
        ' Nothing.
        fileName = fileName.Trim().TrimEnd("."c)
        If String.IsNullOrEmpty(fileName) Then Return Nothing

        Dim hash As String
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            hash = BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(target.AbsoluteUri))).Replace("-", "")
        End Using
        Return IO.Path.Combine(DESK_TEMP_FILE_PATH, hash, fileName)
    End Function

    ''' <summary>
    ''' The text is trimmed, then only absolute http or https is accepted. When parsing fails,
    ''' result is Nothing; for any other scheme, result holds the parsed Uri even though False is
    ''' returned.
    ''' </summary>
    Private Shared Function TryGetWebUri(ByVal url As String, ByRef result As Uri) As Boolean
        result = Nothing
        If String.IsNullOrEmpty(url) Then Return False
        If Not Uri.TryCreate(url.Trim(), UriKind.Absolute, result) Then Return False
        Return result.Scheme = Uri.UriSchemeHttp OrElse result.Scheme = Uri.UriSchemeHttps
    End Function
End Class
