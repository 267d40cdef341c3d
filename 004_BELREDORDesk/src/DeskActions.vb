Imports BELREDOR.Plugin
Imports BELREDOR.User
Imports BELREDOR.Common
Imports System.Windows.Forms
Imports System.Globalization
Imports System.Net

''' <summary>
''' All members are Shared, and the class keeps no fields of its own. It reads and writes DCLIENT,
''' PLUGIN_HOST and module-level values such as CURRENT_SELECTED_TAB and
''' CURRENT_SELECTED_DEPARTMENT.
''' </summary>
Public Class DeskActions


#Region "Ticket List Related "
    ''' <summary>
    ''' Loads the first page of the ticket list for the current tab. IsRequestedTicket turns
    ''' repeated calls into no-ops until something else clears it. Contact users never touch that
    ''' flag and go straight to RequestContactTicket. The department is stored in
    ''' CURRENT_SELECTED_DEPARTMENT before any branch runs, so later paging calls can reuse it.
    ''' </summary>
    Public Shared Sub RequestTicket(Optional department As String = "")
        Try
            If DCLIENT.IsRequestedTicket Then
                Return
            End If
            CURRENT_SELECTED_DEPARTMENT = department
            If DCLIENT.IsContactUser Then
                ' Contact users page through the GCONTL request instead, and status O makes
                ' RequestContactTicket use OpenPageCount.
                RequestContactTicket("O", , department)
                Return
            End If
            ' The flag is set before sending, so a second call made while the reply is pending is
            ' ignored. It stays set even when the tab falls through to RequestMoreTicket below.
            DCLIENT.IsRequestedTicket = True
            ' Counts are forced here (mustRequest True, isDepartmentCount True), so the tab totals
            ' are refreshed for the chosen department on every list load, not only the first one.
            RequestTicketCount(True, department, True)
            Dim request As New DeskTicketList()
            If DCLIENT.IsContactUser Then
                request.type = "GCONTL"
            Else
                ' Only the O, P and H tabs use the GTL list request. Every other tab is paged
                ' through RequestMoreTicket, which keeps its own page counter for each status.
                Select Case CURRENT_SELECTED_TAB
                    Case "O", "P", "H"
                        request.type = "GTL"
                    Case Else
                        ' Returns without sending a GTL request, because RequestMoreTicket builds
                        ' and sends its own request for this tab.
                        RequestMoreTicket(CURRENT_SELECTED_TAB, , , department)
                        Return
                End Select
            End If
            ' An empty date and status with latest False make this the initial list request.
            ' RequestMoreTicket sends the same request type but fills date from its mindate
            ' argument and status with the tab code.
            request.date = String.Empty
            request.status_id = String.Empty
            request.latest = False
            request.token = DCLIENT.Token
            request.department = department
            DCLIENT.Send(ToJsonByte(Of DeskTicketList)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send subject to server
    ''' </summary>
    ''' <param name="subject"></param>
    ''' <remarks></remarks>
    Public Shared Sub SendSubject(subject As String, ticketID As String)
        Try
            ' The local subject is recorded before the request is built. Type STD is shared with
            ' SendAssignee, SendDepartment and SendProduct; the requests differ only in which
            ' field is set.
            EDIT_SUBJECT = subject
            Dim request As New DeskTicketDetail
            request.type = "STD"
            request.ticketid = ticketID
            request.name = subject
            request.token = DCLIENT.Token
            DCLIENT.Send(ToJsonByte(Of DeskTicketDetail)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Pages contact-user ticket lists with the GCONTL type. M is passed to RequestMentionsTicket;
    ''' C, T and S share ClosedPageCount; every other status uses OpenPageCount. The counter is
    ''' incremented before use, so the page number sent is the new value. Returns False only when
    ''' IsValidPaging refuses the page. An exception is logged and the method still returns True.
    ''' </summary>
    Public Shared Function RequestContactTicket(status As String, Optional prevTicketCount As Integer = 0, _
                                               Optional department As String = "") As Boolean
        Try
            Dim request As New MoreTicketList()
            request.status = status
            request.token = DCLIENT.Token
            request.type = "GCONTL"
            Select Case status
                Case "M"
                    RequestMentionsTicket(prevTicketCount, department)
                    Return True
                Case "C", "T", "S"
                    ' The counter keeps its increment even when the page is refused. Example:
                    ' ClosedPageCount 1 and prevTicketCount 0 give a counter of 2,
                    ' IsValidPaging(0, 2) is False, nothing is sent, and the counter stays at 2.
                    DCLIENT.ClosedPageCount += 1
                    If IsValidPaging(prevTicketCount, DCLIENT.ClosedPageCount) = False Then
                        Return False
                    End If
                    request.pageno = DCLIENT.ClosedPageCount
                Case Else
                    DCLIENT.OpenPageCount += 1
                    If IsValidPaging(prevTicketCount, DCLIENT.OpenPageCount) = False Then
                        Return False
                    End If
                    request.pageno = DCLIENT.OpenPageCount
            End Select
            DCLIENT.Send(ToJsonByte(Of MoreTicketList)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Refuses a page only when the caller reports no tickets on the previous page and the counter
    ''' is already past 1. Examples: (0, 1) gives True, (0, 2) gives False, (5, 9) gives True. A
    ''' negative prevTicketCount is treated as an ordinary count and passes.
    ''' </summary>
    Private Shared Function IsValidPaging(prevTicketCount As Integer, pageCount As Integer)
        If prevTicketCount = 0 AndAlso pageCount > 1 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Request more ticket
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function RequestMoreTicket(status As String, Optional mindate As String = "", _
                                             Optional prevTicketCount As Short = 0, _
                                             Optional department As String = "") As Boolean
        ' Fetches the next page for a status tab. O, P and H send a GTL request keyed by the UTC
        ' form of mindate plus the status. M goes to mentions. Any other status sends a GLMT
        ' request whose page number comes from the C, S or T counter. Returns False only when
        ' paging is refused.
        Try
            If DCLIENT.IsContactUser Then
                Return RequestContactTicket(status, prevTicketCount, department)
            End If

            Select Case status
                Case "O", "P", "H"

                    Dim request As New DeskTicketList()
                    If DCLIENT.IsContactUser Then
                        request.type = "GCONTL"
                    Else
                        request.type = "GTL"
                    End If
                    ' convertDateToUTC returns "" for a blank mindate, so a request built here
                    ' without a date looks like the initial request apart from its status code.
                    request.date = convertDateToUTC(mindate)
                    request.status_id = status
                    request.latest = False
                    request.token = DCLIENT.Token
                    ' The department filter is attached only when one is given; otherwise the
                    ' property keeps its default.
                    If Not String.IsNullOrEmpty(department) Then
                        request.department = department
                    End If
                    DCLIENT.Send(ToJsonByte(Of DeskTicketList)(request))
                Case "M"

                    RequestMentionsTicket(prevTicketCount, department)

                Case Else
                    Dim request As New MoreTicketList()
                    request.status = status
                    request.token = DCLIENT.Token

                    If DCLIENT.IsContactUser Then
                        request.type = "GCONTL"
                        request.pageno = DCLIENT.ClosedPageCount
                        DCLIENT.ClosedPageCount += 1
                        If IsValidPaging(prevTicketCount, DCLIENT.ClosedPageCount) = False Then
                            Return False
                        End If
                    Else
                        request.type = "GLMT"
                        ' Same rule as above: an empty department leaves the GLMT request
                        ' unfiltered.
                        If Not String.IsNullOrEmpty(department) Then
                            request.department = department
                        End If
                        Select Case status
                            Case "C"
                                ' Unlike RequestContactTicket, this reads the page number before
                                ' incrementing. With ClosedPageCount 1, pageno is 1 and the
                                ' counter becomes 2. If prevTicketCount is 0, the check then fails
                                ' on 2 and the method returns False; the request already built is
                                ' dropped, not sent.
                                request.pageno = DCLIENT.ClosedPageCount
                                DCLIENT.ClosedPageCount += 1
                                If IsValidPaging(prevTicketCount, DCLIENT.ClosedPageCount) = False Then
                                    Return False
                                End If
                            Case "S"
                                ' Spam and trash keep separate counters from closed, so each tab
                                ' pages on its own.
                                request.pageno = DCLIENT.SpamPageCount
                                DCLIENT.SpamPageCount += 1
                                If IsValidPaging(prevTicketCount, DCLIENT.SpamPageCount) = False Then
                                    Return False
                                End If
                            Case "T"
                                request.pageno = DCLIENT.TrashPageCount
                                DCLIENT.TrashPageCount += 1
                                If IsValidPaging(prevTicketCount, DCLIENT.TrashPageCount) = False Then
                                    Return False
                                End If
                        End Select
                    End If

                    DCLIENT.Send(ToJsonByte(Of MoreTicketList)(request))

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Increments MentionsPageCount first, so the page number sent is the new counter value. With
    ''' prevTicketCount 0, a second call finds the counter at 2 and returns False without sending.
    ''' </summary>
    Public Shared Function RequestMentionsTicket(Optional prevTicketCount As Short = 0, _
                                                 Optional department As String = "") As Boolean
        Try
            DCLIENT.MentionsPageCount += 1
            If IsValidPaging(prevTicketCount, DCLIENT.MentionsPageCount) = False Then
                Return False
            End If
            Dim request As New MentionsTicketList()
            request.type = "GMENTL"
            request.pageno = DCLIENT.MentionsPageCount
            request.token = DCLIENT.Token
            If Not String.IsNullOrEmpty(department) Then
                request.department = department
            End If
            DCLIENT.Send(ToJsonByte(Of MentionsTicketList)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
        Return True
    End Function

    Public Shared Sub RequestTicketDetail(ticketID As String, Optional ticketCode As String = "")
        Try

            ' Returns silently when no client exists yet, instead of letting the property access
            ' below throw and be logged.
            If DCLIENT Is Nothing Then
                Return
            End If

            Dim request As New DeskTicketDetail()
            ' Contact users request GCONTLREP and everyone else GTD. Both requests carry the same
            ' ticket id and code.
            If DCLIENT.IsContactUser Then
                request.type = "GCONTLREP"
            Else
                request.type = "GTD"
            End If
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.ticket_code = ticketCode
            DCLIENT.Send(ToJsonByte(Of DeskTicketDetail)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parse live chat tickets
    ''' </summary>
    ''' <param name="response"></param>
    ''' <remarks></remarks>
    Public Shared Sub ParseTicket(response)
        ' Handles a ticket list reply. data is an array of arrays, and each inner item becomes a
        ' ServerTicket through ParseTicketList and AddTicket. Once the list is stored, it runs the
        ' new-ticket notification check, then requests operators and departments only while their
        ' IsGot flags are still clear (their parse methods set them). The count block and the
        ' product request follow.
        Try

            ' Set before parsing, so the flag is true even if a ticket throws during the loop.
            DCLIENT.IsGotTicketList = True

            Dim data = GetVals(response, "data")
            For Each jArray In data
                For Each ticket In jArray
                    AddTicket(ParseTicketList(ticket))
                Next
            Next

            DCLIENT.CheckNewTicketNotification()

            If Not DCLIENT.IsGotOperators Then
                RequestOperators()
            End If

            If Not DCLIENT.IsGotDepartments Then
                RequestDepartments()
            End If

            ' For contact users on tab C or O past the first page, the method returns here. Later
            ' pages therefore neither reparse counts nor request products. This works because
            ' RequestContactTicket increments the page counters before sending.
            If DCLIENT.IsContactUser Then
                Select Case CURRENT_SELECTED_TAB
                    Case "C"
                        If DCLIENT.ClosedPageCount > 1 Then
                            Return
                        End If
                    Case "O"
                        If DCLIENT.OpenPageCount > 1 Then
                            Return
                        End If
                End Select
            End If

            ' ParseCountTicket returns at once when it is given Nothing.
            ParseCountTicket(GetVals(response, "count"))

            If Not DCLIENT.IsGotProducts Then
                RequestProducts()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Desk Info Related "

    ''' <summary>
    ''' Request all counts
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RequestTicketCount(Optional mustRequest As Boolean = False, Optional department As String = "", _
                                         Optional isDepartmentCount As Boolean = False)
        ' Skips the GTC request once counts have arrived (IsGotTicketGount, set by
        ' ParseCountTicket) unless mustRequest is True. RequestTicket always passes True.
        Try
            If DCLIENT.IsGotTicketGount AndAlso mustRequest = False Then
                Return
            End If
            Dim request As New DeskTicketCount()
            request.type = "GTC"
            request.token = DCLIENT.Token
            request.department = department
            request.isdeptcount = isDepartmentCount
            DCLIENT.Send(ToJsonByte(Of DeskTicketCount)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parse count of all data
    ''' </summary>
    ''' <param name="response"></param>
    ''' <remarks></remarks>
    Public Shared Sub ParseCountTicket(response)
        ' Copies each status entry's count into the matching DCLIENT total: O→OpenTotalCount,
        ' P→ProgressTotalCount, H→PendingTotalCount, M→MentionsTotalCount, C→ClosedTotalCount,
        ' S→SpamTotalCount, T→TrashTotalCount. Unknown codes are ignored. A status missing from
        ' the reply keeps its previous total, and a missing count value is stored as 0.
        Try
            If response Is Nothing Then Return
            Dim counts = GetVals(response, "status")
            ' Marked as received before the loop, so RequestTicketCount stops re-requesting even
            ' if an entry later fails to parse.
            DCLIENT.IsGotTicketGount = True
            For Each count In counts
                Dim status As String = GetVal(count, "status")
                Select Case status
                    Case "O"
                        DCLIENT.OpenTotalCount = GetVal(count, "count", 0)
                    Case "P"
                        DCLIENT.ProgressTotalCount = GetVal(count, "count", 0)
                    Case "H"
                        DCLIENT.PendingTotalCount = GetVal(count, "count", 0)
                    Case "M"
                        DCLIENT.MentionsTotalCount = GetVal(count, "count", 0)
                    Case "C"
                        DCLIENT.ClosedTotalCount = GetVal(count, "count", 0)
                    Case "S"
                        DCLIENT.SpamTotalCount = GetVal(count, "count", 0)
                    Case "T"
                        DCLIENT.TrashTotalCount = GetVal(count, "count", 0)
                End Select
            Next

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Operator Related "

    ''' <summary>
    ''' Request all operator details
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RequestOperators()
        Try
            ' GOL carries only the token. ParseOperator sets IsGotOperators, which ParseTicket
            ' checks before calling this.
            Dim request As New DeskToken()
            request.type = "GOL"
            request.token = DCLIENT.Token
            DCLIENT.Send(ToJsonByte(Of DeskToken)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parse all operators & assign to collection
    ''' </summary>
    ''' <param name="response"></param>
    ''' <remarks></remarks>
    Public Shared Sub ParseOperator(response)
        ' Rebuilds the operator collection from scratch. ClearOperators runs before the loop, so
        ' each reply replaces the list rather than merging with it. An exception partway through
        ' leaves only the operators added so far.
        Try
            DCLIENT.IsGotOperators = True
            Dim data = GetVals(response, "data")
            Dim oOperator As DeskOperator
            ClearOperators()
            For Each d In data
                oOperator = New DeskOperator()
                oOperator.ID = GetVal(d, "_id")
                oOperator.UserName = GetVal(d, "username")
                oOperator.Email = GetVal(d, "email")
                oOperator.Role = GetVal(d, "role")
                oOperator.Status = GetVal(d, "status")
                oOperator.Online = GetVal(d, "online")
                oOperator.AccessToken = GetVal(d, "accesstoken")
                oOperator.Photo = GetVal(d, "photo")
                oOperator.Signature = GetVal(d, "signature")
                ' Departments is assigned only when the operator has a departments array;
                ' otherwise it keeps the DeskOperator default. Readers must allow for that.
                Dim depts As Object = GetVals(d, "departments")
                If depts IsNot Nothing Then
                    oOperator.Departments = New List(Of String)()
                    For Each dept In depts
                        oOperator.Departments.Add(dept.ToString())
                    Next
                End If
                AddOperator(oOperator)
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Department Related "

    ''' <summary>
    ''' Request departments
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RequestDepartments()
        Try
            Dim request As New DeskToken()
            request.type = "GDL"
            request.token = DCLIENT.Token
            DCLIENT.Send(ToJsonByte(Of DeskToken)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Parse Departments
    ''' </summary>
    ''' <param name="response"></param>
    ''' <remarks></remarks>
    Public Shared Sub ParseDepartments(response)
        ' Same replace-all order as ParseOperator: set the flag, clear, then add one
        ' DeskDepartment per entry with its id, parent id and name.
        Try
            DCLIENT.IsGotDepartments = True
            Dim departments = GetVals(response, "data")
            ClearDepartment()
            For Each dept In departments
                AddDepartment(New DeskDepartment() With {.ID = GetVal(dept, "_id"), .Parent_Id = GetVal(dept, "parent_id"), .DepartmentName = GetVal(dept, "departmentname")})
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Product Related "

    ''' <summary>
    ''' Request Products
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RequestProducts()
        Try
            Dim request As New DeskToken()
            request.type = "GPL"
            request.token = DCLIENT.Token
            DCLIENT.Send(ToJsonByte(Of DeskToken)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Parse products
    ''' </summary>
    ''' <param name="response"></param>
    ''' <remarks></remarks>
    Public Shared Sub ParseProducts(response)
        Try
            ' Replaces the product collection; each product keeps only its id and name.
            DCLIENT.IsGotProducts = True
            Dim departments = GetVals(response, "data")
            ClearProducts()
            For Each dept In departments
                AddProduct(New DeskProduct() With {.ID = GetVal(dept, "_id"), .Name = GetVal(dept, "name")})
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Visitor Details "

    ''' <summary>
    ''' Request to get visitor details
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="contactID"></param>
    ''' <remarks></remarks>
    Public Shared Sub RequestVisitorDetails(ticketID As String, contactID As String)
        Try
            ' Besides the ticket and contact ids, the request carries the current user's id from
            ' DCLIENT.UserID.
            Dim request As New SendVisitorDetails()
            request.type = "GVD"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.contact_id = contactID
            request.user_id = DCLIENT.UserID
            DCLIENT.Send(ToJsonByte(Of SendVisitorDetails)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region "Canned Response"

    ''' <summary>
    ''' Request Canned Response
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RequestCannedResponse()
        Try
            ' Canned titles are requested once per session. The flag is set only after Send
            ' returns, so a Send that throws leaves it clear and the next call tries again.
            If DCLIENT.IsGotCannedResponse Then
                Return
            End If
            Dim request As New DeskToken()
            request.type = "GCRL"
            request.token = DCLIENT.Token
            DCLIENT.Send(ToJsonByte(Of DeskToken)(request))
            DCLIENT.IsGotCannedResponse = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestCannedResponseDetail(key As String)
        ' Fetches one canned response by id. ParseCannedResponseDetail builds the full object from
        ' the reply.
        Try
            Dim request As New RequestCannedResponseDetail()
            request.type = "GCRD"
            request.token = DCLIENT.Token
            request.cannedid = key
            DCLIENT.Send(ToJsonByte(Of RequestCannedResponseDetail)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ParseCannedResponse(response)
        Try
            ' The list sits two levels deep (data, then data again). Only id and title are kept
            ' here; the text and photos come from the detail request.
            Dim data = GetVals(GetVals(response, "data"), "data")
            ClearCannedResponses()
            For Each canned In data
                AddCannedResponse(New CannedResponse() With {.ID = GetVal(canned, "_id"), .Title = GetVal(canned, "title")})
            Next
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function ParseCannedResponseDetail(response) As CannedResponse
        ' Builds a full CannedResponse. Dates pass through ConvertDate and photos through
        ' ParseTicketFiles, which gives an empty list when the photo node is absent. If any field
        ' read throws, the exception is logged and the function returns Nothing.
        Try
            Dim canned = GetVals(response, "data")
            Return New CannedResponse() _
            With {
                .ID = GetVal(canned, "_id"),
                .CannedText = GetVal(canned, "canned_text"),
                .Department = GetVal(canned, "department"),
                .CreatedDate = ConvertDate(GetVal(canned, "created_date")),
                .UpdatedDate = ConvertDate(GetVal(canned, "updated_date")),
                .Title = GetVal(canned, "title"),
                .CannedResponsePhotos = ParseTicketFiles(GetVals(canned, "photo"))
            }

        Catch ex As Exception
            LogData(ex)
        End Try
        Return Nothing
    End Function

    Public Shared Function ParseTicketFiles(files As Object) As List(Of TicketFileAttribute)
        ' Turns an attachment array into TicketFileAttribute objects. A Nothing input gives an
        ' empty list; only an exception during a field read makes the function return Nothing
        ' after logging.
        Try
            Dim listFiles As New List(Of TicketFileAttribute)
            If files IsNot Nothing Then
                For Each photo In files
                    Dim tFile As New TicketFileAttribute
                    tFile.ID = GetVal(photo, "_id")
                    tFile.File = GetVal(photo, "file")
                    tFile.Filename = GetVal(photo, "filename")
                    tFile.ContentType = GetVal(photo, "contentType")
                    tFile.Size = GetVal(photo, "size")
                    listFiles.Add(tFile)
                Next
            End If
            Return listFiles
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Form canned response message
    ''' </summary>
    ''' <param name="cResponse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormCannedResponseMessage(cResponse As CannedResponse) As String
        ' Appends one HTML link per canned photo after the canned text, each preceded by <br />.
        ' Type "C" makes GetFileUrl ignore the entity id, app URL and date, so every link points
        ' into the canned-response folder of DCLIENT.EntityName. The URL and the file name are
        ' both HTML-encoded before insertion. With no photos the text is returned unchanged.
        Try

            Dim retValue As String
            retValue = cResponse.CannedText
            If Not cResponse.CannedResponsePhotos Is Nothing AndAlso cResponse.CannedResponsePhotos.Count > 0 Then

                Dim sbFiles As New Text.StringBuilder
                For Each rfile In cResponse.CannedResponsePhotos
                    With sbFiles
                        .AppendFormat("<br /><a href='{0}'>{1}</a>", WebUtility.HtmlEncode(GetFileUrl(String.Empty, cResponse.UpdatedDate, _
                                                              rfile.File, String.Empty, "C")), WebUtility.HtmlEncode(rfile.Filename))
                    End With
                Next
                retValue &= sbFiles.ToString()
            End If
            Return retValue

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


#End Region

#Region " Contact Ticket History "

    ''' <summary>
    ''' Request recent contact tags
    ''' </summary>
    Public Shared Sub RequestRecentContactTags(ticketID As String, emailID As String)
        Try
            ' CONDET identifies the contact by e-mail address plus ticket id. RequestRecentTickets
            ' below uses the contact id and a page number instead.
            Dim request As New DeskContactTickets()
            request.type = "CONDET"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.email = emailID
            DCLIENT.Send(ToJsonByte(Of DeskContactTickets)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Request all ticket of single contact
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <remarks></remarks>
    Public Shared Sub RequestRecentTickets(ticketID As String, contactID As String, pageNo As Short)
        Try
            ' The caller supplies the page number; nothing in this class tracks this paging.
            Dim request As New DeskContactTickets()
            request.type = "GCONT"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.cid = contactID
            request.pageno = pageNo
            DCLIENT.Send(ToJsonByte(Of DeskContactTickets)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


#Region " Send Ping / Pong to server "

    ''' <summary>
    ''' Send pong to server as reply
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub PongToServer()
        Try
            ' Answers a server ping with a PONG that carries only the token.
            Dim request As New DeskToken()
            request.type = "PONG"
            request.token = DCLIENT.Token
            DCLIENT.Send(ToJsonByte(Of DeskToken)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Send Sen to server "

    ''' <summary>
    ''' Send seen status to server
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="seenIDs"></param>
    ''' <remarks></remarks>
    Public Shared Sub SendSeenMessages(ticketID As String, seenIDs As List(Of String))
        Try
            ' Reports which of the ticket's reply ids have been seen. The list is sent exactly as
            ' given.
            Dim request As New SendSeenMessage()
            request.type = "RSEN"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.reply_ids = seenIDs
            DCLIENT.Send(ToJsonByte(Of SendSeenMessage)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region


#Region " Parse Ticket Detail "

    ''' <summary>
    ''' Returns the first ticket of the data array as a ServerTicketDetail, with NodeAppUrl copied
    ''' from the reply's top level. Returns Nothing when data is absent or when parsing throws. For
    ''' contact users whose ticket has an assignee, it also sends CheckAssigneeOnline for that
    ''' ticket and assignee.
    ''' </summary>
    Public Shared Function ParseTicketDetail(response) As ServerTicketDetail
        Dim nodeUrl As String
        Try
            Dim ticks = GetVals(response, "data")
            nodeUrl = GetVal(response, "nodeappurl")
            If ticks Is Nothing Then
                Return Nothing
            End If
            ' Only element 0 is used; any further entries are ignored.
            ticks = ticks(0)
            Dim tDetail = ParseTicketListOrDetail(ticks)
            If Not tDetail Is Nothing Then
                tDetail.NodeAppUrl = nodeUrl
            End If
            If DCLIENT.IsContactUser AndAlso Not String.IsNullOrEmpty(tDetail.Assignee) Then
                CheckAssigneeOnline(tDetail.ID, tDetail.Assignee)
            End If
            Return tDetail
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts a local date string into UTC text. The format is the abbreviated day name,
    ''' two-digit day, abbreviated month, four-digit year, then 24-hour time with milliseconds and a
    ''' literal Z. The invariant culture keeps day and month names independent of the user's locale.
    ''' A blank or whitespace string gives "". A Nothing or unparseable value is logged and the
    ''' function returns Nothing.
    ''' </summary>
    Public Shared Function convertDateToUTC(dat As String)
        Try
            If dat.Trim().Equals("") Then
                Return ""
            End If

            Dim parseLocalDate As Date = ToDateTime(dat)
            parseLocalDate = parseLocalDate.ToUniversalTime()
            Return parseLocalDate.ToString("ddd, dd MMM yyyy HH:mm:ss.fffZ", CultureInfo.InvariantCulture)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Parser shared by list items and detail replies; ParseTicketList converts its result into a
    ''' ServerTicket. The optional arrays to_email, last_replied, its seen list and reply are built
    ''' only when present; otherwise their properties keep their defaults. Followers, CC, tags and
    ''' contact tags come from helpers that return an empty list when the node is missing.
    ''' </summary>
    Public Shared Function ParseTicketListOrDetail(ticket) As ServerTicketDetail
        Try
            Dim tDetail As New ServerTicketDetail()
            tDetail.ID = GetVal(ticket, "_id")
            tDetail.TicketCode = GetVal(ticket, "ticket_code")
            tDetail.MailBoxID = GetVal(ticket, "mailbox_id")
            tDetail.CInti = GetVal(ticket, "c_inti")
            tDetail.UpdatedOn = GetVal(ticket, "updatedon")
            tDetail.CUpdatedOn = GetVal(ticket, "c_updatedon")
            tDetail.Source = GetVal(ticket, "src")
            tDetail.Name = GetVal(ticket, "name")
            tDetail.Subject = GetVal(ticket, "subject")
            tDetail.DepartmentId = GetVal(ticket, "department_id")
            tDetail.DepartmentParentId = GetVal(ticket, "department_pid")
            tDetail.ProductId = GetVal(ticket, "product_id")
            Dim fromUser As Object = GetVals(ticket, "from")
            ' From is created even when the from node is missing. ConvertTicketDetailToList reads
            ' From.Name without checking for Nothing, so it depends on this.
            tDetail.From = New TicketEmail() With {
                .Id = GetVal(fromUser, "id"),
                .Name = GetVal(fromUser, "name"),
                .Email = GetVal(fromUser, "email")
            }

            tDetail.EntityId = GetVal(ticket, "entity_id")
            tDetail.PostedOn = ConvertDate(GetVal(ticket, "postedon"))
            tDetail.Status = GetVal(ticket, "status")
            Dim toEmails As Object = GetVals(ticket, "to_email")
            If Not toEmails Is Nothing Then
                tDetail.ToEmails = New List(Of TicketEmail)()
                For Each tEmail In toEmails
                    tDetail.ToEmails.Add(New TicketEmail() With {
                        .Address = GetVal(tEmail, "address"),
                        .Name = GetVal(tEmail, "name")
                    })
                Next
            End If

            tDetail.ReplyCount = GetVal(ticket, "reply_count")
            ' A nonzero reply_count is raised by one and 0 stays 0. For example, 3 becomes 4.
            If tDetail.ReplyCount <> 0 Then
                tDetail.ReplyCount += 1
            End If
            tDetail.V = GetVal(ticket, "__v", 0)

            tDetail.CC = GetCC(ticket)

            Dim lastReplied As Object = GetVals(ticket, "last_replied")
            If Not lastReplied Is Nothing Then
                tDetail.LastReplied = New TicketLastReplied() With {
                    .Source = GetVal(lastReplied, "src"),
                    .Content = GetVal(lastReplied, "content"),
                    .Name = GetVal(lastReplied, "name"),
                    .ID = GetVal(lastReplied, "id")
                }

                tDetail.LastReplied.Date = ConvertDate(GetVal(lastReplied, "date"))

                Dim seenLastReplied As Object = GetVals(lastReplied, "seen")
                If Not seenLastReplied Is Nothing Then
                    tDetail.LastReplied.Seen = New List(Of String)()
                    For Each sen In seenLastReplied
                        tDetail.LastReplied.Seen.Add(sen.ToString())
                    Next
                End If
            End If

            tDetail.MergedWith = GetVal(ticket, "mergedwith")
            tDetail.Assignee = GetVal(ticket, "assignee")

            Dim replys As Object = GetVals(ticket, "reply")
            ' PageNo records reply paging: 0 when the reply array is absent, 1 when four or more
            ' replies arrived, and -1 when fewer arrived (including an empty array).
            tDetail.PageNo = 0
            If Not replys Is Nothing Then
                tDetail.Reply = New List(Of TicketReply)()
                Dim tReply As TicketReply
                For Each reply In replys
                    tReply = ParseTicketReply(reply)
                    ' Inserting at index 0 reverses the server order: replies A, B, C are stored
                    ' as C, B, A.
                    tDetail.Reply.Insert(0, tReply)
                Next
                If tDetail.Reply.Count >= 4 Then
                    tDetail.PageNo = 1
                Else
                    tDetail.PageNo = -1
                End If
            End If

            tDetail.TicketCount = GetVal(ticket, "ticket_count", 0)
            tDetail.FirstContactedOn = ConvertDate(GetVal(ticket, "first_contacted_on"))
            tDetail.LastContactedOn = ConvertDate(GetVal(ticket, "last_contacted_on"))
            tDetail.IsContact = GetVal(ticket, "isContact", False)
            tDetail.EntityName = GetVal(ticket, "entityname")
            ' is_new defaults to True when missing. ConvertTicketDetailToList then treats such a
            ' ticket as eligible for the new-ticket flag.
            tDetail.IsNew = GetVal(ticket, "is_new", True)
            tDetail.Followers = GetFollowers(ticket)
            tDetail.Tags = GetTags(ticket)
            tDetail.ContactTags = GetContactTags(ticket)
            tDetail.OtherTicketCount = GetVal(ticket, "otherticketcnt", 0)

            Return tDetail
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetFollowers(response) As List(Of String)
        Try
            Dim followers As New List(Of String)
            ' Each follower entry is stored in its string form; a missing followers node gives an
            ' empty list.
            Dim ccList As Object = GetVals(response, "followers")
            If Not ccList Is Nothing Then
                For Each c In ccList
                    followers.Add(c.ToString())
                Next
            End If

            Return followers
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetCC(response) As List(Of TicketEmail)
        Try
            Dim ccLists As New List(Of TicketEmail)
            ' CC entries keep only the address and name; a missing cc node gives an empty list.
            Dim ccList As Object = GetVals(response, "cc")
            If Not ccList Is Nothing Then
                ccLists = New List(Of TicketEmail)
                For Each c In ccList
                    ccLists.Add(New TicketEmail() With {
                    .Address = GetVal(c, "address"),
                    .Name = GetVal(c, "name")
                })
                Next
            End If
            Return ccLists
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetTags(response) As List(Of String)
        Try
            Dim tags As New List(Of String)
            ' Tags follow the same pattern as followers: string form of each entry, or an empty
            ' list when the node is absent.
            Dim tList As Object = GetVals(response, "tags")
            If Not tList Is Nothing Then
                For Each c In tList
                    tags.Add(c.ToString())
                Next
            End If

            Return tags
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetContactTags(response) As List(Of String)
        Try
            Dim cTags As New List(Of String)
            ' Contact tags are read from their own contacttags node, separate from the ticket tags
            ' above.
            Dim tList As Object = GetVals(response, "contacttags")
            If Not tList Is Nothing Then
                For Each c In tList
                    cTags.Add(c.ToString())
                Next
            End If
            Return cTags
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function GetTicketSeenList(seenUsers) As List(Of TicketSeen)
        ' Builds TicketSeen entries with readon converted to local time by HtmlHelper.ToLocalTime
        ' and replyid stored as MessageID. A Nothing input gives an empty list.
        Try
            Dim seens As New List(Of TicketSeen)
            If Not seenUsers Is Nothing Then
                For Each seen In seenUsers
                    seens.Add(New TicketSeen() With {.ReadOn = HtmlHelper.ToLocalTime(GetVal(seen, "readon")),
                                                     .ID = GetVal(seen, "id"),
                                                     .MessageID = GetVal(seen, "replyid")
                    })
                Next
            End If
            Return seens
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Parses a reply from an envelope where the text is msg and the sender, source, date and id
    ''' sit under replydata. With screenstop True, only type and lastreplyid are read, and the id
    ''' comes from lastreplyid instead of _id.
    ''' </summary>
    Public Shared Function ParseTicketScreen(reply As Object, Optional screenstop As Boolean = False) As TicketReply
        Try

            Dim r As New TicketReply()

            r.Id = GetVal(reply, "_id")

            If screenstop = False Then
                r.Content = GetVal(reply, "msg")
                Dim repData As Object = GetVals(reply, "replydata")
                Dim fromUser As Object = GetVals(repData, "from")
                Dim IsOp As Object
                r.Source = GetVal(repData, "src")
                r.PostedOn = GetVal(repData, "postedon")
                ' Overwrites the outer _id read above with the id found inside replydata.
                r.Id = GetVal(repData, "_id")
                If Not fromUser Is Nothing Then
                    r.From = New TicketEmail() With {
                    .Id = GetVal(fromUser, "id"),
                    .Name = GetVal(fromUser, "name"),
                    .Email = GetVal(fromUser, "email")
                }
                    ' isOp is copied only when present and non-empty; otherwise IsOP keeps its
                    ' TicketEmail default.
                    IsOp = GetVal(fromUser, "isOp")
                    If IsOp IsNot Nothing AndAlso Not String.IsNullOrEmpty(IsOp.ToString()) Then
                        r.From.IsOP = IsOp
                    End If
                End If

                Dim seenObj As Object = GetVals(reply, "seen")
                If Not seenObj Is Nothing Then
                    r.Seen = GetTicketSeenList(seenObj)
                End If
                r.IsInternalNote = GetVal(reply, "is_internal_note", False)
                r.CMsgID = GetVal(reply, "cmsgid")
                r.Type = GetVal(reply, "type")
                r.IsHtml = GetVal(reply, "isHTML", False)
                r.IsFirstReply = GetVal(reply, "is_firstreply", False)
            Else
                r.Type = GetVal(reply, "type")
                r.Id = GetVal(reply, "lastreplyid")

            End If


            Return r
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#Region " Ticket Reply "

    ''' <summary>
    ''' Parsed ticket reply value
    ''' </summary>
    ''' <param name="reply"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ParseTicketReply(reply) As TicketReply
        ' Unlike ParseTicketScreen, this reads a reply whose fields sit at the top level, and it
        ' converts postedon to local time. Status, From, Seen and FileAttributes are first set to
        ' Nothing and filled only when their node exists, so callers can test them for Nothing.
        Try

            Dim tReply As New TicketReply()
            tReply.Id = GetVal(reply, "_id")
            tReply.Source = GetVal(reply, "src")
            tReply.IsSessionEnd = GetVal(reply, "is_sessionend", False)
            Dim status As Object = GetVals(reply, "status")
            tReply.Status = Nothing
            If Not status Is Nothing Then
                tReply.Status = New TicketStatus() With {.After = GetVal(status, "after"), .Before = GetVal(status, "before")}
            End If

            tReply.Content = GetVal(reply, "content")
            tReply.StripMessage = GetVal(reply, "stripmsg")
            tReply.HtmlContent = GetVal(reply, "htmlcontent")

            Dim fromUser As Object = GetVals(reply, "from")
            tReply.From = Nothing
            If Not fromUser Is Nothing Then
                tReply.From = New TicketEmail() With {
                    .Id = GetVal(fromUser, "id"),
                    .Name = GetVal(fromUser, "name"),
                    .Email = GetVal(fromUser, "email")
                }
                ' Same rule as in ParseTicketScreen: isOp is applied only when it has a non-empty
                ' value.
                Dim IsOp As Object = GetVal(fromUser, "isOp")
                If IsOp IsNot Nothing AndAlso Not String.IsNullOrEmpty(IsOp.ToString()) Then
                    tReply.From.IsOP = IsOp
                End If
            End If

            tReply.PostedOn = HtmlHelper.ToLocalTime(GetVal(reply, "postedon"))

            Dim seenObj As Object = GetVals(reply, "seen")
            tReply.Seen = Nothing
            If Not seenObj Is Nothing Then
                tReply.Seen = GetTicketSeenList(seenObj)
            End If

            ' An att array that is present but empty gives an empty list; a missing att node
            ' leaves FileAttributes as Nothing.
            Dim attributes As Object = GetVals(reply, "att")
            tReply.FileAttributes = Nothing
            If Not attributes Is Nothing Then
                tReply.FileAttributes = ParseTicketFiles(attributes)
            End If
            tReply.IsInternalNote = GetVal(reply, "is_internal_note", False)
            tReply.CMsgID = GetVal(reply, "cmsgid")
            tReply.Type = GetVal(reply, "type")
            tReply.IsHtml = GetVal(reply, "isHTML", False)
            tReply.IsFirstReply = GetVal(reply, "is_firstreply", False)

            Return tReply
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

    Public Shared Function ParseTicketList(ticket) As ServerTicket
        Try
            ' Chains the two steps. A failure in either step is logged, and the result is Nothing.
            Return ConvertTicketDetailToList(ParseTicketListOrDetail(ticket))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Copies the fields the list needs into a ServerTicket and converts both update times to local
    ''' time. DiffTime is computed from the local update time, and Content is taken from the last
    ''' reply. The method then decides the new-ticket flags.
    ''' </summary>
    Public Shared Function ConvertTicketDetailToList(tDetail As ServerTicketDetail) As ServerTicket
        Try
            Dim tList As New ServerTicket()
            tList.ID = tDetail.ID
            tList.TicketCode = tDetail.TicketCode
            tList.Assignee = tDetail.Assignee
            tList.UpdatedOn = tDetail.UpdatedOn.ToLocalTime()
            tList.CUpdateOn = tDetail.CUpdatedOn.ToLocalTime()
            tList.Source = tDetail.Source
            tList.Name = tDetail.Name
            tList.Subject = tDetail.Subject
            tList.Status = tDetail.Status
            tList.DepartmentId = tDetail.DepartmentId
            tList.ReplyCount = tDetail.ReplyCount
            tList.From = tDetail.From
            tList.LastReplied = tDetail.LastReplied
            tList.IsNew = tDetail.IsNew
            If Not tList.LastReplied Is Nothing Then
                tList.Content = tList.LastReplied.Content
            End If

            tList.DiffTime = GetDiffTime(tList.UpdatedOn)

            ' A ticket is flagged new only when all of these hold: status O or a contact user; a
            ' last reply with a seen list exists; that reply was not written by the current user
            ' (or has no id); the current user is not in the seen list (or it is empty); and IsNew
            ' is True or missing.
            Dim isNewTicket = False
            If tList.Status = "O" OrElse DCLIENT.IsContactUser Then
                If Not tList.LastReplied Is Nothing AndAlso Not tList.LastReplied.Seen Is Nothing Then
                    If String.IsNullOrEmpty(tList.LastReplied.ID) OrElse Not tList.LastReplied.ID = DCLIENT.UserID Then
                        If tList.LastReplied.Seen.Count = 0 OrElse tList.LastReplied.Seen.Contains(DCLIENT.UserID) = False Then
                            ' If(tList.IsNew, True) treats a missing IsNew as True.
                            If If(tList.IsNew, True) Then
                                ' A pending task keyed by "TSEN_ " plus the ticket id suppresses
                                ' the flag once. The task is removed and the ticket is not marked
                                ' new. A later conversion without the task marks the ticket new if
                                ' the other conditions still hold.
                                Dim sTaskID As String = String.Format("TSEN_ " & tDetail.ID)
                                If ToDoTask.CheckTaskExists(sTaskID) Then
                                    ToDoTask.Remove(sTaskID)
                                Else
                                    isNewTicket = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            tList.IsNewTicket = isNewTicket
            ' IsMyNewTicket is evaluated only for new tickets.
            If isNewTicket AndAlso IsMyNewTicket(tList.Assignee, tList.Content) Then
                tList.IsMyNewTicket = True
            End If
            ' An empty sender name falls back to the e-mail address, so the list shows the address
            ' instead of a blank.
            If String.IsNullOrEmpty(tList.From.Name) Then
                tList.From.Name = tList.From.Email
            End If
            Return tList
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Function IsMyNewTicket(assignee As String, content As String) As Boolean
        Try
            ' True when the ticket is assigned to the current user or the last reply text contains
            ' the display name. The Contains test is case-sensitive. If assignee or content is
            ' Nothing, the call throws, the exception is logged, and the function returns False.
            Return assignee.Equals(DCLIENT.UserID) OrElse content.Contains(DCLIENT.DisplayName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

    Public Shared Function ConvertTicketEmailToSendTicketEmail(tEmails As List(Of TicketEmail)) As List(Of SendTicketEmail)
        Try
            ' Maps display TicketEmail objects to the outgoing SendTicketEmail shape, keeping only
            ' name and address. A Nothing list is logged and gives Nothing.
            Return tEmails.Select(Function(cc) New SendTicketEmail() With {.name = cc.Name, .address = cc.Address}).ToList()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Form time ago
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDiffTime(dt As Date) As String
        ' Produces the short age label: whole days when at least one, otherwise whole hours,
        ' otherwise an empty string. Examples: a day difference of 2 gives "2d"; a day difference
        ' of 0 with an hour difference of 5 gives "5h"; 40 minutes gives "". A time in the future
        ' gives negative differences and therefore "".
        Try
            Dim retValue As String
            retValue = String.Empty
            Dim dayDiff As Short = DateDiff(DateInterval.Day, dt, Now)
            If dayDiff > 0 Then
                retValue = String.Format("{0}d", dayDiff)
            Else
                dayDiff = DateDiff(DateInterval.Hour, dt, Now)
                If dayDiff > 0 Then
                    retValue = String.Format("{0}h", dayDiff)
                End If
            End If
            Return retValue
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


#Region " File Operation "

    ''' <summary>
    ''' Make URL for files attached to tickets
    ''' </summary>
    ''' <param name="entityId"></param>
    ''' <param name="postedOn"></param>
    ''' <param name="filename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileUrl(entityId As String, postedOn As Date, filename As String, appUrl As String, Optional type As String = "") As String
        ' Builds an attachment URL in one of three forms. Type "C" gives WEB_SERVER_URL +
        ' CANNED_RESPONSE_FILE_URL + entity name + "/" + file name. Otherwise a non-empty appUrl
        ' gives appUrl + month folder + "/" + file name. Otherwise the URL is WEB_SERVER_URL +
        ' "/ticket/attachment/" + entity id + "/" + month folder + "/" + file name. Errors are
        ' logged and give "".
        Dim sMonth As String
        Dim retValue As String
        retValue = String.Empty

        Try
            ' The month folder is postedOn as a two-digit month, a hyphen and a four-digit year,
            ' formatted with the invariant culture.
            sMonth = postedOn.ToString("MM-yyyy", CultureInfo.InvariantCulture)
            Select Case type
                Case "C"
                    ' Canned files ignore the entityId argument and use DCLIENT.EntityName
                    ' instead.
                    retValue = String.Format("{0}{1}{2}/{3}", WEB_SERVER_URL, CANNED_RESPONSE_FILE_URL, DCLIENT.EntityName, filename)
                Case Else
                    If Not String.IsNullOrEmpty(appUrl) Then
                        ' No slash is inserted between appUrl and the month folder, so appUrl must
                        ' already end with one.
                        retValue = String.Format("{0}{1}/{2}", appUrl, sMonth, filename)
                    Else
                        retValue = String.Format("{0}/ticket/attachment/{1}/{2}/{3}", WEB_SERVER_URL, entityId, sMonth, filename)
                    End If
            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Returns an &lt;img&gt; tag whose u attribute holds the encoded file URL; clicking it passes
    ''' that URL to the host's window.external.DownloadAndOpenURL. Image files show themselves as
    ''' the picture. Other files show the extension icon from PLUGIN_HOST.GetExtensionImgUrl. On an
    ''' exception the plain file name is returned instead of HTML.
    ''' </summary>
    Public Shared Function GetFileHTML(entityId As String, postedOn As Date, filename As String, appUrl As String, Optional type As String = "", Optional displayFileName As String = "")
        Dim retValue As String
        retValue = filename
        Try

            Dim isImage As Boolean = IsValidImageExtension(filename)
            Dim url As String = WebUtility.HtmlEncode(GetFileUrl(entityId, postedOn, filename, appUrl, type))
            Dim title As String = WebUtility.HtmlEncode(displayFileName)
            If isImage Then
                retValue = String.Format("<img src=""{0}"" u='{0}' title='{1}' onclick='javascript:window.external.DownloadAndOpenURL(this.getAttribute(""u""))' />", url, title)
            Else
                Dim imgUrl As String = WebUtility.HtmlEncode(DeskModule.PLUGIN_HOST.GetExtensionImgUrl(filename))
                retValue = String.Format("<img src=""{0}"" u='{1}' title='{2}' onclick='javascript:window.external.DownloadAndOpenURL(this.getAttribute(""u""))'/>", imgUrl, url, title)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return retValue
    End Function

    Public Shared Function IsValidImageExtension(filePath As String) As Boolean
        Try
            If String.IsNullOrEmpty(filePath) OrElse System.IO.Path.HasExtension(filePath) = False Then
                Return False
            End If
            ' Examples: "scan.PNG" has extension ".PNG", which becomes "png" and gives True;
            ' "notes.pdf" gives False. An empty name, or one without an extension, returns False
            ' before this point. Lowering the text makes the check case-insensitive.
            Dim validExtensions As String() = {"jpg", "jpeg", "gif", "png", "bmp"}
            Return validExtensions.Contains(System.IO.Path.GetExtension(filePath).Substring(1).ToLower())
        Catch ex As Exception

        End Try
    End Function

    Public Shared Sub CheckUploadFile(response)
        Try
            If ToDoTask.GetTasksCount() <= 0 Then
                Return
            End If

            ' ToUpper makes the type match case-insensitive.
            Dim sType As String = GetVal(response, "type").ToUpper()
            Dim data As Object = Nothing
            Dim cmsgid As String
            ' The two types place the same values differently. SAVREP nests cmsgid inside data;
            ' RTN keeps cmsgid at the top level beside replydata.
            Select Case sType
                Case "SAVREP"
                    data = GetVals(response, "data")
                    cmsgid = GetVal(data, "cmsgid")
                Case "RTN"
                    data = GetVals(response, "replydata")
                    cmsgid = GetVal(response, "cmsgid")
            End Select
            If data Is Nothing Then
                Return
            End If

            Dim sTicketId As String = GetVal(data, "ticket_id")
            Dim messageID As String = GetVal(data, "_id")

            If ToDoTask.CheckTaskExists(cmsgid) = False Then
                Return
            End If
            Dim tInfo As TaskInfo = ToDoTask.GetTask(cmsgid)
            If tInfo Is Nothing Then
                Return
            End If
            ' The task is removed before uploading, so a second matching message finds no task and
            ' does not upload the files again.
            ToDoTask.Remove(tInfo)
            ' Example: Arg1 "a.png;b.pdf" gives two paths, and only the upload of the second one
            ' raises the add-file event.
            Dim files As String() = tInfo.Arg1.Split(";")
            UploadAllFiles(sTicketId, messageID, files)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Open Live Chat Ticket Detail "

    ''' <summary>
    ''' Opens the ticket in a new tab (IsNewTab True). With isBlink False it stops once the form is
    ''' shown. Otherwise, in the non-default view with the plugin window already active, it stops
    ''' the window flash; in every other case it raises a new-message notification for the ticket.
    ''' </summary>
    Public Shared Sub OpenTicketDetail(ticketId As String, Optional ticketResponse As Object = Nothing, _
                                       Optional isBlink As Boolean = True)
        Try

            Dim tDesk As New TicketDetail(ticketId, ticketResponse)
            tDesk.IsNewTab = True
            PLUGIN_HOST.ShowDetailForm(tDesk, , isBlink)
            If isBlink = False Then
                Return
            End If
            If PLUGIN_HOST.GetDefaultView() = False AndAlso _
                PLUGIN_HOST.IsActiveDirectPluginWindow(tDesk.Handle) Then
                PLUGIN_HOST.StopFlashWindow(tDesk.Handle)
            Else
                DCLIENT.RaiseNewMessageNotification(ticketId)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a ticket while reusing what is already on screen. An existing desk for the ticket is
    ''' activated: as a window in the non-default view, or as a tab in the default view. Otherwise
    ''' the first reusable desk loads the ticket. Otherwise a new TicketDetail is shown. Finally
    ''' reruns the new-ticket notification check however the method exits.
    ''' </summary>
    Public Shared Sub OpenTicketDetailIfNotExists(ticketID As String, Optional isNewTab As Boolean = False)
        Try
            If isNewTab = False Then
                ' When the caller did not ask for a new tab, a ticket that DCLIENT reports as an
                ' existing chat ticket still gets its own tab.
                isNewTab = DCLIENT.CheckChatTicketExists(ticketID)
            End If
            ' New-ticket indicators are cleared first, so the ticket stops showing as new
            ' whichever branch below opens it.
            RaiseChangeNewTicketNotification(ticketID, False)
            SetIsNewTicket(ticketID, False)
            Dim tDesk As TicketDetail
            If PLUGIN_HOST.GetDefaultView() = False AndAlso CheckDeskExists(ticketID) Then
                SetActiveWindow(ticketID)
            Else
                If CheckDeskExists(ticketID) Then
                    tDesk = GetDesk(ticketID)
                    PLUGIN_HOST.SetDetailActiveWindow(ticketID)
                    Return
                End If
                If isNewTab = False Then
                    Dim prevTicket As String = String.Empty
                    For Each key As String In GetDeskKeys()
                        tDesk = GetDesk(key)
                        ' A desk with text in its reply box is never reused, so an unsent reply is
                        ' kept. Desks opened as dedicated new tabs are skipped too.
                        If Not tDesk Is Nothing AndAlso tDesk.IsNewTab = False AndAlso tDesk.ContainsContentInReplyBox() = False Then
                            ' The old key is captured before OpenTicket changes the desk, so
                            ' EditDetailScreen receives both the previous ticket and the updated
                            ' desk.
                            prevTicket = tDesk.Key
                            tDesk.OpenTicket(ticketID)
                            PLUGIN_HOST.EditDetailScreen(prevTicket, tDesk)
                            PLUGIN_HOST.SetDetailActiveWindow(ticketID)
                            Return
                        End If
                    Next
                End If
                tDesk = New TicketDetail(ticketID, Nothing)
                tDesk.IsNewTab = isNewTab
                PLUGIN_HOST.ShowDetailForm(tDesk, , False)
            End If

        Catch ex As Exception
            LogData(ex)
        Finally
            DCLIENT.CheckNewTicketNotification()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the download header and the thumbnail list for one message id. The header div df_{id}
    ''' is hidden when there are no files. Its text is "Download" for one file and "Download All"
    ''' for more, followed by the count. Example: three files give display:block, "Download All" and
    ''' "3 attachments". The list f_{id} is emitted even when empty.
    ''' </summary>
    Public Shared Function GetAttachmentHtml(id As String, entityID As String, appUrl As String, postedOn As DateTime, files As List(Of TicketFileAttribute), Optional type As String = "") As String
        Try

            Dim img As String = HtmlHelper.EmbedImageToSourcePath(My.Resources.download_16, "download_16.png", True)
            Dim text As String = String.Empty
            Dim styleDisplay As String = "display:none;"

            Dim sb As New Text.StringBuilder()
            With sb
                If Not files Is Nothing AndAlso files.Count > 0 Then
                    If files.Count = 1 Then
                        text = "Download"
                    Else
                        text = "Download All"
                    End If
                    styleDisplay = "display:block;"
                End If

                ' The id fills both the element id and both click handlers, so downloadattachments
                ' is called with the same id that names the list f_{id}.
                .AppendFormat("<div id='df_{3}' class='download-files' style='{4}'><img src=""{0}"" onclick='javascript:downloadattachments(""{3}"")' /><span onclick='javascript:downloadattachments(""{3}"")' class='download-link'>{1}</span><span class='download-count'>{2} attachments</span></div>", img, text, If(files Is Nothing, 0, files.Count), id, styleDisplay)

                .AppendFormat("<ul id='f_{0}' class='file-attachment'>", id)
                If Not files Is Nothing AndAlso files.Count > 0 Then
                    For Each fattr In files
                        .Append("<li class='thumb'>")
                        .Append(GetFileLIHtml(entityID, appUrl, postedOn, fattr.File, fattr.Filename, type))
                        .Append("</li>")
                    Next
                End If
                .Append("</ul>")
            End With
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds the body of one list item: the file's &lt;img&gt; from GetFileHTML, then a div whose
    ''' text and tooltip are both the encoded display name.
    ''' </summary>
    Public Shared Function GetFileLIHtml(entityID As String, appUrl As String, postedOn As DateTime, downloadFileName As String, displayFileName As String, Optional type As String = "")
        Try
            Dim sb As New Text.StringBuilder
            sb.Append(GetFileHTML(entityID, postedOn, downloadFileName, appUrl, type, displayFileName))
            sb.AppendFormat("<div class='fname' title='{0}'>{0}</div>", WebUtility.HtmlEncode(displayFileName))
            Return sb.ToString()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Uploads the files one after another to the e-mail upload URL for messageID. Only the last
    ''' upload tells DCLIENT to attach its result to the message. Returns the last upload's
    ''' response, "" for an empty array, or Nothing after an exception.
    ''' </summary>
    Public Shared Function UploadAllFiles(ticketID As String, messageID As String, aFiles As String()) As String
        Try
            Dim iCount As Short
            iCount = aFiles.Length
            Dim isLastfile As Boolean
            Dim fName As String
            Dim response As String
            response = String.Empty
            For i As Short = 0 To iCount - 1
                isLastfile = (i = iCount - 1)
                fName = aFiles(i)
                response = UploadFile(ticketID, messageID, fName, isLastfile)
            Next
            Return response
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' upload file
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="filePath"></param>
    ''' <param name="isLastFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UploadFile(ticketID As String, messageID As String, filePath As String, isLastFile As Boolean) As String
        Try
            ' Posts the file with DCLIENT.AccessToken to WEB_SERVER_URL + EMAIL_FILE_UPLOAD_URL +
            ' messageID. An empty response skips the trace and the event, and the function returns
            ' Nothing.
            Dim sURL As String = String.Format("{0}{1}{2}", WEB_SERVER_URL, EMAIL_FILE_UPLOAD_URL, messageID)
            Dim response As String = FileUploadManager.GetURLToken(DCLIENT.AccessToken, sURL, filePath)
            If Not String.IsNullOrEmpty(response) Then
                BELREDOR.Common.TraceLog.Write(String.Format("Send-File >> {0}", response))
                If isLastFile Then
                    ' The event receives only this last upload's deserialized response; responses
                    ' from earlier files are not passed on.
                    DCLIENT.RaiseAddFileToMessage(ticketID, messageID, ToClassObject(Of Object)(response))
                End If
                Return response
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


    ''' <summary>
    ''' Chat variant. Uploads each file to the chat URL for the ticket and collects element 0 of
    ''' each deserialized response into an array, in upload order. An exception on any file stops
    ''' the batch; it is logged and the function returns Nothing.
    ''' </summary>
    Public Shared Function UploadAllFiles(ticketID As String, aFiles As String()) As Object
        Try
            Dim tField As New List(Of Object)
            Dim iCount As Short
            iCount = aFiles.Length
            Dim isLastfile As Boolean
            Dim fName As String
            Dim response As String
            response = String.Empty
            For i As Short = 0 To iCount - 1
                isLastfile = (i = iCount - 1)
                fName = aFiles(i)
                response = UploadFile(ticketID, fName, isLastfile)
                tField.Add(ToClassObject(Of Object)(response)(0))
            Next
            Return tField.ToArray()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' upload file
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="filePath"></param>
    ''' <param name="isLastFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UploadFile(ticketID As String, filePath As String, isLastFile As Boolean) As String
        Try
            ' Posts to WEB_SERVER_URL + CHAT_FILE_UPLOAD_URL + ticketID and returns the raw
            ' response, or Nothing when it is empty. This variant raises no event.
            Dim sURL As String = String.Format("{0}{1}{2}", WEB_SERVER_URL, CHAT_FILE_UPLOAD_URL, ticketID)
            Dim response As String = FileUploadManager.GetURLToken(DCLIENT.AccessToken, sURL, filePath)
            If Not String.IsNullOrEmpty(response) Then
                BELREDOR.Common.TraceLog.Write(String.Format("Send-File >> {0}", response))
                Return response
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function


#End Region

#Region " Registry Operations "

    Public Shared Sub SaveToRegistry(key As String, value As String)
        Try
            ' All desk settings share the "OutputDesk" section of the host's registry store;
            ' GetFromRegistry reads from the same section.
            PLUGIN_HOST.SetValueToRegistry("OutputDesk", key, value)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetFromRegistry(key As String, defaultValue As String) As String
        Try
            Return PLUGIN_HOST.GetValueFromRegistry("OutputDesk", key, defaultValue)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region " Merge dignation "

    Public Shared Sub RequestMergeTickets(ticketCode As String, contactEmail As String)
        Try

            Dim request As RequestMergeTickets
            ' The counter is incremented first, so each call asks for the next GMTL page for this
            ' ticket code and contact e-mail. Nothing in this class resets the counter.
            DCLIENT.MergeTicketPageCount += 1
            request = New RequestMergeTickets()
            request.type = "GMTL"
            request.pageno = DCLIENT.MergeTicketPageCount
            request.token = DCLIENT.Token
            request.tcode = ticketCode
            request.email = contactEmail
            DCLIENT.Send(ToJsonByte(Of RequestMergeTickets)(request))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function ParseMergeTickets(ticket) As MergeTickets
        Try
            Dim response As New MergeTickets()
            response.TicketCode = GetVal(ticket, "tcode")
            Dim data As Object = GetVals(ticket, "data")
            ' MTicketDetails is created only when data exists; a reply without data returns a
            ' MergeTickets whose list keeps its default. Each entry's from block becomes a
            ' TicketEmail even when the block is missing.
            If Not data Is Nothing Then
                response.MTicketDetails = New List(Of MergeTicketDetails)()
                For Each tick In data
                    Dim dTicket As New MergeTicketDetails()
                    dTicket.ID = GetVal(tick, "_id")
                    dTicket.PostedOn = ConvertDate(GetVal(tick, "postedon"))
                    dTicket.Status = GetVal(tick, "status")
                    dTicket.Subject = GetVal(tick, "subject")
                    dTicket.TicketCode = GetVal(tick, "ticket_code")
                    dTicket.Assignee = GetVal(tick, "assignee")
                    Dim fromUser As Object = GetVals(tick, "from")
                    dTicket.From = New TicketEmail() With {
                        .Id = GetVal(fromUser, "id"),
                        .Name = GetVal(fromUser, "name"),
                        .Email = GetVal(fromUser, "email")
                    }
                    response.MTicketDetails.Add(dTicket)
                Next
            End If
            Return response
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub SendMergeTicket(mergeTicketID As String, primaryTicketID As String, mergeTicketCode As String, _
                                      primaryTicketCode As String, primarySource As String, mergeStatus As String)
        Try
            ' Sends both ticket ids and codes, the primary ticket's source and the merge status
            ' exactly as given; no values are checked here.
            Dim request As New SendMergeTickets
            request.type = "SAVMER"
            request.token = DCLIENT.Token
            request.mergeid = mergeTicketID
            request.primaryid = primaryTicketID
            request.mergecode = mergeTicketCode
            request.primarycode = primaryTicketCode
            request.primarysrc = primarySource
            request.mergestatus = mergeStatus
            DCLIENT.Send(ToJsonByte(Of SendMergeTickets)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Create New Contact N Ticket "

    Public Shared Sub AddNewTicket(contactID As String, name As String, email As String, _
                                   company As String, assigneeID As String, subject As String, _
                                   content As String, department As String, priority As String, _
                                   customfields As String)
        Try
            Dim request As New SendNewTicket
            request.type = "SAVNEWTIC"
            request.token = DCLIENT.Token
            ' Contact users send only subject, department, content, priority and custom fields.
            ' Contact details and the assignee are added only for other users.
            If DCLIENT.IsContactUser = False Then
                request.cid = contactID
                request.name = name
                request.email = email
                request.company = company
                request.assignee = assigneeID
            End If

            request.subject = subject
            request.deptid = department
            request.content = content
            request.priority = priority
            ' Custom fields arrive as one packed string and are unpacked by ParseCustomFields only
            ' when it is non-empty.
            If Not String.IsNullOrEmpty(customfields) Then
                request.customfields = ParseCustomFields(customfields)
            End If
            DCLIENT.Send(ToJsonByte(Of SendNewTicket)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#Region " Create New Contact "


    Public Shared Sub SendSearchContact(searchVal As String)
        Try
            ' Sends the search text unchanged with the token.
            Dim request As New SendSearchContact()
            request.type = "SEARCON"
            request.token = DCLIENT.Token
            request.searchvalue = searchVal
            DCLIENT.Send(ToJsonByte(Of SendSearchContact)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Unpacks "name||value;name||value" text. Empty segments, such as the one after a trailing
    ''' ";", are skipped. A value containing a comma becomes a string array. Example:
    ''' "size||L;colors||red,blue;" gives size = "L" and colors = {"red","blue"}. A segment without
    ''' "||" throws on fields(1); the exception is logged and the result is Nothing, so AddNewTicket
    ''' sends no custom fields.
    ''' </summary>
    Private Shared Function ParseCustomFields(customfields As String) As List(Of CustomField)
        Try
            Dim customs As String() = Split(customfields, ";")
            Dim fields As String()
            Dim listFields As New List(Of CustomField)
            Dim custField As CustomField
            For Each f In customs
                If String.IsNullOrEmpty(f) = False Then
                    fields = Split(f, "||")
                    custField = New CustomField()
                    custField.name = fields(0)
                    If fields(1).Contains(",") Then
                        custField.value = Split(fields(1), ",")
                    Else
                        custField.value = fields(1)
                    End If
                    listFields.Add(custField)
                End If
            Next
            Return listFields
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region

#Region " Ticket History "

    Public Shared Sub RequestTicketHistory()
        Try

            Dim request As RequestTicketHistory
            ' The counter is incremented first, so each call requests the following DCALLHIS page.
            DCLIENT.TicketHistoryPageCount += 1
            request = New RequestTicketHistory()
            request.type = "DCALLHIS"
            request.token = DCLIENT.Token
            request.pageno = DCLIENT.TicketHistoryPageCount
            DCLIENT.Send(ToJsonByte(Of RequestTicketHistory)(request))


        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Create Contact "

    Public Shared Sub CreateContact()
        Try

            ' Fills the CRTCON request from the current user's name, e-mail, phone and company and
            ' leaves the other fields empty. Unlike the other requests in this class, it sets no
            ' token.
            Dim userDetails As UserFullInfo = UserServices.GetCurrentUserFullDetails()
            Dim request As New CreateContactDetails
            request.type = "CRTCON"
            request.cname = userDetails.Name
            request.cemail = userDetails.Email
            request.tag = String.Empty
            request.phone = userDetails.Phone
            request.company = userDetails.CompanyName
            request.address = String.Empty
            request.country = String.Empty
            request.website = String.Empty
            request.contactid = String.Empty
            DCLIENT.Send(ToJsonByte(Of CreateContactDetails)(request))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Check Assignee Online "

    Public Shared Sub CheckAssigneeOnline(ticketID As String, assigneeID As String)
        Try

            ' Sent by ParseTicketDetail for contact users whose ticket has an assignee.
            Dim request As New AssigneeOnlineDetails
            request.type = "CHKASSISTA"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.assigneeid = assigneeID
            DCLIENT.Send(ToJsonByte(Of AssigneeOnlineDetails)(request))

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Close All Tabs "

    Public Shared Sub CloseAllTabs()
        Try
            Dim tDetail As TicketDetail
            ' The view mode is read once before the loop. In the default view, desks and the
            ' new-ticket desk are closed as host tabs by key; otherwise their forms are closed
            ' directly.
            Dim IsDefaultView As Boolean = PLUGIN_HOST.GetDefaultView()
            For Each tReply As String In GetDeskKeys()
                If IsDefaultView Then
                    PLUGIN_HOST.CloseTab(tReply)
                Else
                    tDetail = GetDesk(tReply)
                    If Not tDetail Is Nothing Then
                        tDetail.Close()
                    End If
                End If
            Next

            If CheckNewDeskExists() Then
                If IsDefaultView Then
                    PLUGIN_HOST.CloseTab(NEW_DESK_KEY)
                Else
                    Dim nTicket As NewTicket = GetNewDesk()
                    If Not nTicket Is Nothing Then
                        nTicket.Close()
                    End If
                End If
            End If
            ' ClearAll runs after every close has been issued.
            ClearAll()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Appear Offline "

    Public Shared Sub SendAppearOffline(staus As String)
        Try
            Dim request As New SendStatusChange()
            ' force is always "1"; only the status comes from the caller.
            request.type = "CS"
            request.token = DCLIENT.Token
            request.status = staus
            request.force = "1"
            DCLIENT.Send(ToJsonByte(Of SendStatusChange)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Send Delete Message "

    Public Shared Sub SendDeleteMessage(messageID As String)
        Try
            Dim request As New SendDeleteMessage()
            ' Identifies the reply to delete by its id.
            request.type = "DREP"
            request.token = DCLIENT.Token
            request.replyid = messageID
            DCLIENT.Send(ToJsonByte(Of SendDeleteMessage)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Send reply mail success "

    ''' <summary>
    ''' Send reply mail success message
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SendReplyMailSuccess(messageID As String)
        Try
            Dim request As New SendReplyMailSuccess()
            request.type = "RMS"
            request.token = DCLIENT.Token
            request.replyid = messageID
            ' The signature flag is sent as CBit of DCLIENT.IsSignature.
            request.signature = CBit(DCLIENT.IsSignature)
            DCLIENT.Send(ToJsonByte(Of SendReplyMailSuccess)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


#End Region

#Region " Send typing message "

    Public Shared Sub SendTypingMessage(ticketID As String, assignee As String, deparmentID As String, visitorID As String, followers As List(Of String))
        Try
            Dim request As New SendTypingMessage()
            request.type = "TN"
            request.token = DCLIENT.Token
            ' Sender is fixed to "O", and the name and user id come from DCLIENT, so typing
            ' notices name the current user. Assignee, department, visitor and followers are
            ' passed through as given.
            request.sender = "O"
            request.name = DCLIENT.DisplayName
            request.user_id = DCLIENT.UserID
            request.ticketid = ticketID
            request.assignee = assignee
            request.department_id = deparmentID
            request.visitor_id = visitorID
            request.followers = followers
            DCLIENT.Send(ToJsonByte(Of SendTypingMessage)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Assign / Forward Ticket "

    ''' <summary>
    ''' Assign ticket to assignee ID
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="assigneeID"></param>
    ''' <remarks></remarks>
    Public Shared Sub SendAssignee(ticketID As String, assigneeID As String)
        ' This method and the senders below pass the request object to the generic Send(Of T)
        ' instead of serializing it with ToJsonByte. Assignee, department and product changes all
        ' use type STD and differ only in the field set.
        Try
            Dim request As New SendTicketAssignee()
            request.type = "STD"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.assignee = assigneeID
            DCLIENT.Send(Of SendTicketAssignee)(request)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send department changes to server
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="departmentID"></param>
    ''' <remarks></remarks>
    Public Shared Sub SendDepartment(ticketID As String, departmentID As String)
        Try
            Dim request As New SendTicketDepartment()
            request.type = "STD"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.deptid = departmentID
            DCLIENT.Send(Of SendTicketDepartment)(request)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send Product changes to server
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="productID"></param>
    ''' <remarks></remarks>
    Public Shared Sub SendProduct(ticketID As String, productID As String)
        Try
            Dim request As New SendTicketProduct()
            request.type = "STD"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.product_id = productID
            DCLIENT.Send(Of SendTicketProduct)(request)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Send followers
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="ccMails"></param>
    ''' <remarks></remarks>
    Public Shared Sub SendFollowers(ticketID As String, ccMails As List(Of SendTicketEmail))
        Try
            ' Followers go in the CC property as SendTicketEmail entries;
            ' ConvertTicketEmailToSendTicketEmail produces that shape.
            Dim request As New SendFollowers()
            request.type = "SAVFOL"
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.CC = ccMails
            DCLIENT.Send(Of SendFollowers)(request)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Send Tags for Ticket & Contact "

    ''' <summary>
    ''' Send tag details to server
    ''' </summary>
    ''' <param name="ticketID"></param>
    ''' <param name="type"></param>
    ''' <param name="tags"></param>
    ''' <remarks></remarks>
    Public Shared Sub SendTag(ticketID As String, type As String, tags As List(Of String))
        Try
            Dim request As New SendTag()
            ' The caller chooses the type code, so one method covers every tag operation it is
            ' called for. SendContactTag follows the same pattern keyed by contact id.
            request.type = type
            request.token = DCLIENT.Token
            request.ticketid = ticketID
            request.tags = tags
            DCLIENT.Send(Of SendTag)(request)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SendContactTag(contactID As String, type As String, tags As List(Of String))
        Try
            Dim request As New SendContactTag()
            request.type = type
            request.token = DCLIENT.Token
            request.contactid = contactID
            request.tags = tags
            DCLIENT.Send(Of SendContactTag)(request)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

#Region " Make Tab / Window active "

    ''' <summary>
    ''' Make ticket tab as active
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetActiveWindow(key As String)
        ' Looks the desk up by key. If GetDesk gives Nothing, the Details overload returns without
        ' doing anything.
        Try
            SetActiveWindow(GetDesk(key))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub SetActiveNewTicketWindow()
        Try
            SetActiveWindow(GetNewDesk())
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Overload shared by ticket windows and the new-ticket window; it ignores Nothing.
    ''' </summary>
    Public Shared Sub SetActiveWindow(tDetail As BELREDOR.Plugin.Details)
        Try
            If tDetail Is Nothing Then
                Return
            End If
            tDetail.SetMeActive()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the host's active window key only when it matches an open desk key; otherwise it
    ''' returns "".
    ''' </summary>
    Public Shared Function GetActiveTicketID() As String
        Try

            Dim key As String = PLUGIN_HOST.GetActiveWindowKey()
            Dim tickID As String = String.Empty
            If Not String.IsNullOrEmpty(key) Then
                For Each tKey In GetDeskKeys()
                    If key = tKey Then
                        tickID = tKey
                        Exit For
                    End If
                Next
            End If
            Return tickID

        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#End Region


#Region " Get Custom Fields "

    Public Shared Sub GetCustomFields()
        Try
            ' GTCF carries only the token.
            Dim request As New DeskToken()
            request.type = "GTCF"
            request.token = DCLIENT.Token
            DCLIENT.Send(ToJsonByte(Of DeskToken)(request))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

#End Region

End Class
