Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

' Stand-in for the Desk ticket server (see DeskServer.vbproj). Each message is one JSON object followed by ";EOL;"
' (004 ModCommon.MSG_SEP); a request is answered with a message of the same "type", and changes are pushed to the
' other signed-in agents (TSN, ASN, RTN, NTN, TSEN, OL, TN) as 004 DeskClient/TicketList/TicketDetail read them.
Public Class TicketServer
    Public Const SEP As String = ";EOL;"
    Public ReadOnly Store As DeskStore
    Public ReadOnly FilesFolder As String
    ''' <summary>When set, a client must send VALAPP with this code first (004 APP_TOKEN).</summary>
    Public Property AppToken As String = ""
    Public Property TcpPort As Integer
    Public Property HttpPort As Integer
    Private _listener As TcpListener
    Private _http As HttpListener
    Private ReadOnly _sessions As New List(Of Session)
    Private ReadOnly _tokens As New Dictionary(Of String, String)   ' login token -> operator id

    Private Class Session
        Public Client As TcpClient
        Public OperatorId As String
        Public AccessToken As String
        Public AppValid As Boolean
    End Class

    Public Sub New(store As DeskStore, filesFolder As String)
        Me.Store = store
        Me.FilesFolder = filesFolder
    End Sub

    ''' <summary>Listens on 127.0.0.1; a port of 0 takes a free one (read TcpPort/HttpPort afterwards).</summary>
    Public Sub Start(tcpPort As Integer, httpPort As Integer)
        _listener = New TcpListener(IPAddress.Loopback, tcpPort)
        _listener.Start()
        Me.TcpPort = CType(_listener.LocalEndpoint, IPEndPoint).Port
        If httpPort = 0 Then
            Dim l As New TcpListener(IPAddress.Loopback, 0) : l.Start() : httpPort = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        End If
        Me.HttpPort = httpPort
        _http = New HttpListener()
        _http.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", httpPort))
        _http.Start()
        Dim t As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True} : t.Start()
        Dim h As New Threading.Thread(AddressOf HttpLoop) With {.IsBackground = True} : h.Start()
    End Sub

    Public Sub [Stop]()
        Try : _listener.Stop() : _http.Stop() : Catch : End Try
        SyncLock _sessions
            For Each s In _sessions : s.Client.Close() : Next
            _sessions.Clear()
        End SyncLock
    End Sub

#Region "TCP"
    Private Sub AcceptLoop()
        Try
            Do
                Dim c = _listener.AcceptTcpClient()
                Dim s As New Session With {.Client = c, .AppValid = String.IsNullOrEmpty(AppToken)}
                SyncLock _sessions : _sessions.Add(s) : End SyncLock
                Dim t As New Threading.Thread(Sub() ReadLoop(s)) With {.IsBackground = True} : t.Start()
            Loop
        Catch
        End Try
    End Sub

    Private Sub ReadLoop(s As Session)
        Dim buffer(8191) As Byte, pending As String = ""
        Try
            Dim stream = s.Client.GetStream()
            Do
                Dim n = stream.Read(buffer, 0, buffer.Length)
                If n <= 0 Then Exit Do
                pending &= Encoding.UTF8.GetString(buffer, 0, n)
                Dim i = pending.IndexOf(SEP)
                While i >= 0
                    Dim text = pending.Substring(0, i)
                    pending = pending.Substring(i + SEP.Length)
                    If text.Trim().Length > 0 Then
                        SyncLock Store
                            Handle(s, JObject.Parse(text))
                        End SyncLock
                    End If
                    i = pending.IndexOf(SEP)
                End While
            Loop
        Catch
        End Try
        SyncLock _sessions : _sessions.Remove(s) : End SyncLock
        s.Client.Close()
    End Sub

    Private Sub Send(s As Session, msg As JObject)
        Try
            Dim b = Encoding.UTF8.GetBytes(msg.ToString(Formatting.None) & SEP)
            SyncLock s
                s.Client.GetStream().Write(b, 0, b.Length)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>Sends to every signed-in agent, except one session when given.</summary>
    Private Sub Broadcast(msg As JObject, Optional except As Session = Nothing)
        Dim all As Session()
        SyncLock _sessions : all = _sessions.Where(Function(x) x.OperatorId IsNot Nothing AndAlso x IsNot except).ToArray() : End SyncLock
        For Each x In all : Send(x, msg) : Next
    End Sub

    Private Shared Function Msg(type As String, ParamArray pairs As Object()) As JObject
        Dim o As New JObject From {{"type", type}}
        For i = 0 To pairs.Length - 2 Step 2
            o(CStr(pairs(i))) = If(TypeOf pairs(i + 1) Is JToken, DirectCast(pairs(i + 1), JToken), JToken.FromObject(If(pairs(i + 1), "")))
        Next
        Return o
    End Function

    Private Shared Function Str(r As JObject, key As String) As String
        Dim v = r(key)
        Return If(v Is Nothing OrElse v.Type = JTokenType.Null, "", v.ToString())
    End Function
#End Region

#Region "Requests"
    Private Sub Handle(s As Session, r As JObject)
        Dim type = Str(r, "type").ToUpperInvariant()
        If type = "PING" Then Send(s, Msg("PONG")) : Return
        If type = "PONG" Then Return
        If type = "VALAPP" Then
            s.AppValid = Str(r, "code") = AppToken AndAlso AppToken <> ""
            Send(s, If(s.AppValid, Msg("VALAPP_SUCCESS"), Msg("ERROR", "msg", "Invalid application")))
            Return
        End If
        If type = "AUTH" Then Auth(s, r) : Return
        If s.OperatorId Is Nothing Then Send(s, Msg("ERROR", "msg", "Not signed in")) : Return
        Dim op = Store.FindOperator(s.OperatorId)
        Dim ticket = Store.FindTicket(If(Str(r, "ticketid") <> "", Str(r, "ticketid"), Str(r, "ticket_code")))
        Select Case type
            Case "GTC"
                Send(s, Msg(type, "status", Store.Counts(Str(r, "department"), s.OperatorId)))
            Case "GTL", "GCONTL"
                Dim list = Store.TicketsOf(Str(r, "status_id"), Str(r, "department"), s.OperatorId)
                If Str(r, "date") <> "" Then
                    Dim before = Date.Parse(Str(r, "date"), Globalization.CultureInfo.InvariantCulture).ToUniversalTime()
                    list = list.Where(Function(t) Date.Parse(Str(t, "updatedon")).ToUniversalTime() < before).ToList()
                End If
                Dim pages As New JArray() : pages.Add(New JArray(list.Take(20)))
                Send(s, Msg(type, "data", pages, "count", New JObject From {{"status", Store.Counts(Str(r, "department"), s.OperatorId)}}))
            Case "GLMT"
                Send(s, Msg(type, "data", New JArray(Page(Store.TicketsOf(Str(r, "status"), Str(r, "department"), s.OperatorId), Str(r, "pageno")))))
            Case "GMENTL"
                Send(s, Msg(type, "data", New JArray(Page(Store.Mentions(s.OperatorId), Str(r, "pageno")))))
            Case "SEARTIC"
                Dim q = Str(r, "searchval").ToLowerInvariant()
                Dim found = Store.Tickets.Where(Function(t) Str(t, "subject").ToLowerInvariant().Contains(q) OrElse Str(t, "ticket_code") = q OrElse
                                                    Str(t, "name").ToLowerInvariant().Contains(q) OrElse
                                                    t("reply").Any(Function(x) Str(DirectCast(x, JObject), "content").ToLowerInvariant().Contains(q))).ToList()
                Send(s, Msg(type, "data", New JArray(Page(found, Str(r, "pageno"), 0)), "ticketcnt", found.Count))
            Case "GTD", "GCONTLREP"
                If ticket Is Nothing Then Send(s, Msg("ERROR", "msg", "No such ticket")) : Return
                Send(s, Msg(type, "ticketid", ticket("_id"), "data", New JArray(ticket), "tags", ticket("tags"), "followers", ticket("followers"),
                             "contacttags", ticket("contacttags"), "cc", ticket("cc")))
            Case "GREP"
                If ticket Is Nothing Then Return
                Send(s, Msg(type, "ticketid", ticket("_id"), "data", ticket("reply")))
            Case "GOL" : Send(s, Msg(type, "data", New JArray(Store.Operators)))
            Case "GDL" : Send(s, Msg(type, "data", New JArray(Store.Departments)))
            Case "GPL" : Send(s, Msg(type, "data", New JArray(Store.Products)))
            Case "GCRL" : Send(s, Msg(type, "data", New JObject From {{"data", New JArray(Store.Canned.Select(Function(c) New JObject From {{"_id", c("_id")}, {"title", c("title")}}))}}))
            Case "GCRD"
                Dim c = Store.Canned.FirstOrDefault(Function(x) Str(x, "_id") = Str(r, "cannedid"))
                Send(s, Msg(type, "data", If(CType(c, JToken), New JObject())))
            Case "GTCF" : Send(s, Msg(type, "data", New JArray(Store.CustomFields)))
            Case "SAVREP", "SNOT", "PRY"
                If ticket Is Nothing Then Return
                Dim reply = Store.AddReply(ticket, s.OperatorId, Str(op, "username"), True, Str(r, "content"), type = "SNOT", Str(r, "cmsgid"))
                Dim st = TryCast(r("status"), JObject)
                Send(s, Msg(If(type = "PRY", "RTN", "SAVREP"), "ticketid", ticket("_id"), "cmsgid", Str(r, "cmsgid"), "data", reply, "replydata", reply))
                Broadcast(Msg("RTN", "ticketid", ticket("_id"), "cmsgid", Str(r, "cmsgid"), "replydata", reply), s)
                If st IsNot Nothing Then ChangeStatus(ticket, Str(st, "after"))
            Case "STD"
                If ticket Is Nothing Then Return
                If r("status") IsNot Nothing Then
                    ChangeStatus(ticket, Str(DirectCast(r("status"), JObject), "after"))
                ElseIf r("assignee") IsNot Nothing Then
                    ticket("assignee") = Str(r, "assignee")
                    Dim note = Store.AddReply(ticket, s.OperatorId, Str(op, "username"), True, "Assigned to " & Str(Store.FindOperator(Str(r, "assignee")), "username"), True)
                    note("from")("toid") = Str(r, "assignee")
                    Broadcast(Msg("ASN", "ticketid", ticket("_id"), "replydata", note))
                ElseIf r("deptid") IsNot Nothing Then
                    ticket("department_id") = Str(r, "deptid")
                ElseIf r("product_id") IsNot Nothing Then
                    ticket("product_id") = Str(r, "product_id")
                ElseIf r("name") IsNot Nothing Then
                    ticket("subject") = Str(r, "name")
                End If
                Send(s, Msg(type, "ticketid", ticket("_id"), "deptid", ticket("department_id"), "data", "success"))
            Case "SAVNEWTIC"
                Dim t = Store.AddTicket(Str(r, "subject"), Str(r, "content"), Str(r, "name"), Str(r, "email"), "O", Str(r, "assignee"), Str(r, "deptid"))
                Send(s, Msg(type, "message", "", "ticketid", t("_id"), "replyid", t("reply")(0)("_id")))
                Broadcast(Msg("NTN", "ticketid", t("_id"), "data", New JArray(t)))
            Case "SEARCON"
                Dim q = Str(r, "searchval").ToLowerInvariant()
                Dim contacts = Store.Tickets.Select(Function(t) DirectCast(t("from"), JObject)).Where(Function(f) (Str(f, "name") & " " & Str(f, "email")).ToLowerInvariant().Contains(q)) _
                                    .GroupBy(Function(f) Str(f, "email")).Select(Function(g) New JObject From {{"_id", g.First()("id")}, {"name", g.First()("name")}, {"email", g.Key}})
                Send(s, Msg(type, "data", New JArray(contacts)))
            Case "STT", "RTT", "SCT", "RCT"
                If ticket Is Nothing Then Return
                Dim arr = DirectCast(ticket(If(type.EndsWith("TT"), "tags", "contacttags")), JArray)
                Dim tag = Str(r, "tag")
                If type.StartsWith("S") Then arr.Add(tag) Else arr.Where(Function(x) CStr(x) = tag).ToList().ForEach(Sub(x) x.Remove())
                Send(s, Msg(type, "ticketid", ticket("_id"), "data", "success"))
            Case "SAVFOL"
                If ticket Is Nothing Then Return
                ticket("followers") = If(r("followers"), New JArray())
                Send(s, Msg(type, "ticketid", ticket("_id"), "data", "success"))
            Case "CONDET"
                If ticket Is Nothing Then Return
                Send(s, Msg(type, "ticketid", ticket("_id"), "contacttags", ticket("contacttags")))
            Case "GCONT"
                If ticket Is Nothing Then Return
                Dim email = Str(DirectCast(ticket("from"), JObject), "email")
                Send(s, Msg(type, "ticketid", ticket("_id"), "data", New JArray(Store.Tickets.Where(Function(t) Str(DirectCast(t("from"), JObject), "email") = email))))
            Case "GVD"
                Dim v = If(TryCast(ticket?("visitor"), JObject), New JObject())
                Send(s, Msg("DVD", "ticketid", Str(r, "ticketid"), "from", Str(v, "from"), "os", Str(v, "os"), "pgDet", If(v("pgDet"), New JArray())))
            Case "CHKASSISTA"
                Dim online As Boolean
                SyncLock _sessions : online = _sessions.Any(Function(x) x.OperatorId = Str(r, "assignee")) : End SyncLock
                Send(s, Msg(type, "ticketid", Str(r, "ticketid"), "online", online))
            Case "RSEN"
                If ticket Is Nothing Then Return
                DirectCast(ticket("last_replied")("seen"), JArray).Add(s.OperatorId)
                Broadcast(Msg("TSEN", "ticketid", ticket("_id"), "opid", s.OperatorId))
            Case "TN" : Broadcast(Msg("TN", "ticketid", Str(r, "ticketid"), "opid", s.OperatorId, "name", Str(op, "username")), s)
            Case "DREP"
                If ticket IsNot Nothing Then ticket("reply").Where(Function(x) Str(DirectCast(x, JObject), "_id") = Str(r, "replyid")).ToList().ForEach(Sub(x) x.Remove())
                Send(s, Msg(type, "ticketid", Str(r, "ticketid"), "replyid", Str(r, "replyid")))
            Case "CS"
                op("status") = Str(r, "status")   ' "1" available, "A" not available, "A1" appear offline always
                Send(s, Msg(type, "status", Str(r, "status")))
            Case "DCALLHIS" : Send(s, Msg(type, "data", New JArray(Store.Tickets.Where(Function(t) Str(t, "assignee") = s.OperatorId))))
            Case "GMTL"
                Dim email = Str(r, "email")
                Send(s, Msg(type, "data", New JArray(Store.Tickets.Where(Function(t) Str(DirectCast(t("from"), JObject), "email") = email))))
            Case "RMS" ' the agent confirms a reply went out by mail: every agent's open ticket clears its edit mark
                Dim t = Store.Tickets.FirstOrDefault(Function(x) x("reply").Any(Function(y) Str(DirectCast(y, JObject), "_id") = Str(r, "replyid")))
                If t IsNot Nothing Then Broadcast(Msg("RMSN", "ticketid", t("_id"), "_id", Str(r, "replyid")))
            Case Else
                Send(s, Msg("ERROR", "msg", "Unknown request " & type))
        End Select
    End Sub

    Private Function Page(list As List(Of JObject), pageNo As String, Optional firstPage As Integer = 1) As IEnumerable(Of JObject)
        Dim p As Integer = 0
        Integer.TryParse(pageNo, p)
        Return list.Skip(Math.Max(0, p - firstPage) * 20).Take(20)
    End Function

    Private Sub ChangeStatus(ticket As JObject, toStatus As String)
        Dim fromStatus = Str(ticket, "status")
        If toStatus = "" OrElse toStatus = fromStatus Then Return
        ticket("status") = toStatus
        Broadcast(Msg("TSN", "ticketid", ticket("_id"), "fromstatus", fromStatus, "tostatus", toStatus))
    End Sub

    Private Sub Auth(s As Session, r As JObject)
        If Not s.AppValid Then Send(s, Msg("ERROR", "msg", "Application not validated")) : Return
        Dim op As JObject = Nothing
        If Str(r, "username") <> "" Then
            Dim pw As String = Nothing
            If Store.Passwords.TryGetValue(Str(r, "username"), pw) AndAlso pw = Str(r, "password") Then op = Store.FindOperator(Str(r, "username"))
        ElseIf _tokens.ContainsKey(Str(r, "token")) Then
            op = Store.FindOperator(_tokens(Str(r, "token")))
        End If
        If op Is Nothing Then Send(s, Msg("ERROR", "msg", "Invalid username or password")) : Return
        s.OperatorId = Str(op, "_id")
        s.AccessToken = Guid.NewGuid().ToString("N")
        Dim token = Guid.NewGuid().ToString("N")
        _tokens(token) = s.OperatorId
        op("online") = "1"
        op("accesstoken") = s.AccessToken
        Send(s, Msg("AUTH_SUCCESS", "accesstoken", s.AccessToken, "token", token, "username", op("username"), "user_id", op("_id"),
                    "entityname", DeskStore.EntityName, "filepath", "", "role", op("role"), "signature", op("signature")))
        Broadcast(Msg("OL", "opid", op("_id"), "onlinecids", New JArray()))
    End Sub

    Public Function IsAccessToken(token As String) As Boolean
        SyncLock _sessions
            Return Not String.IsNullOrEmpty(token) AndAlso _sessions.Any(Function(x) x.AccessToken = token)
        End SyncLock
    End Function
#End Region

#Region "HTTP attachments"
    Private Sub HttpLoop()
        Try
            Do
                Dim ctx = _http.GetContext()
                Try
                    ServeHttp(ctx)
                Catch ex As Exception
                    ctx.Response.StatusCode = 500
                End Try
                ctx.Response.Close()
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>POST /upload/replyattachment/{replyId} or /upload/ticketattachment/{ticketId} (multipart field flAttach,
    ''' header accesstoken) stores the file and answers [{_id, file, filename, contentType, size}];
    ''' GET /ticket/attachment/{entity}/{MM-yyyy}/{file} and /cannedTicket/attachment/{entity}/{file} return it.</summary>
    Private Sub ServeHttp(ctx As HttpListenerContext)
        Dim parts = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        If ctx.Request.HttpMethod = "POST" AndAlso parts.Length = 3 AndAlso parts(0) = "upload" Then
            If Not IsAccessToken(ctx.Request.Headers("accesstoken")) Then ctx.Response.StatusCode = 401 : Return
            Dim body As Byte()
            Using ms As New IO.MemoryStream() : ctx.Request.InputStream.CopyTo(ms) : body = ms.ToArray() : End Using
            Dim fileName As String = Nothing, contentType As String = Nothing
            Dim data = ReadMultipart(body, ctx.Request.ContentType, fileName, contentType)
            If data Is Nothing Then ctx.Response.StatusCode = 400 : Return
            Dim id = Store.NewId()
            Dim month = Date.UtcNow.ToString("MM-yyyy", Globalization.CultureInfo.InvariantCulture)
            Dim stored = id & "_" & IO.Path.GetFileName(fileName)
            Dim folder = IO.Path.Combine(FilesFolder, DeskStore.EntityName, month)
            IO.Directory.CreateDirectory(folder)
            IO.File.WriteAllBytes(IO.Path.Combine(folder, stored), data)
            Dim att As New JObject From {{"_id", id}, {"file", stored}, {"filename", fileName}, {"contentType", contentType}, {"size", data.Length}}
            SyncLock Store
                Dim target = If(parts(1) = "replyattachment",
                    Store.Tickets.SelectMany(Function(t) t("reply")).OfType(Of JObject).FirstOrDefault(Function(x) Str(x, "_id") = parts(2)),
                    Store.FindTicket(parts(2))?("reply")?.LastOrDefault())
                If target IsNot Nothing Then DirectCast(target("att"), JArray).Add(att)
            End SyncLock
            Dim b = Encoding.UTF8.GetBytes(New JArray(att).ToString(Formatting.None))
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(b, 0, b.Length)
        ElseIf ctx.Request.HttpMethod = "GET" AndAlso parts.Length >= 4 AndAlso parts(1) = "attachment" Then
            Dim file = IO.Path.Combine(FilesFolder, parts(2), If(parts(0) = "cannedTicket", "", parts(3)), IO.Path.GetFileName(parts(parts.Length - 1)))
            If Not IO.File.Exists(file) Then ctx.Response.StatusCode = 404 : Return
            Dim b = IO.File.ReadAllBytes(file)
            ctx.Response.OutputStream.Write(b, 0, b.Length)
        Else
            ctx.Response.StatusCode = 404
        End If
    End Sub

    ''' <summary>The first file part of a multipart body (the agent writes Environment.NewLine, so both line ends are read).</summary>
    Private Shared Function ReadMultipart(body As Byte(), contentType As String, ByRef fileName As String, ByRef partType As String) As Byte()
        Dim boundary = "--" & contentType.Substring(contentType.IndexOf("boundary=") + 9).Trim(""""c)
        Dim text = Encoding.GetEncoding(28591).GetString(body)   ' one char per byte
        Dim headEnd = text.IndexOf(vbLf & vbLf), skip = 2
        Dim crlf = text.IndexOf(vbCrLf & vbCrLf)
        If crlf >= 0 AndAlso (headEnd < 0 OrElse crlf < headEnd) Then headEnd = crlf : skip = 4
        If headEnd < 0 Then Return Nothing
        Dim head = text.Substring(0, headEnd)
        Dim m = System.Text.RegularExpressions.Regex.Match(head, "filename=""([^""]*)""")
        fileName = If(m.Success, Encoding.UTF8.GetString(Encoding.GetEncoding(28591).GetBytes(m.Groups(1).Value)), "file")
        Dim t = System.Text.RegularExpressions.Regex.Match(head, "Content-Type:\s*(\S+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        partType = If(t.Success, t.Groups(1).Value, "application/octet-stream")
        Dim start = headEnd + skip
        Dim [end] = text.LastIndexOf(boundary)
        If [end] < start Then Return Nothing
        If [end] > 0 AndAlso text([end] - 1) = vbLf Then [end] -= 1
        If [end] > 0 AndAlso text([end] - 1) = vbCr Then [end] -= 1
        Return body.Skip(start).Take([end] - start).ToArray()
    End Function
#End Region
End Class
