Imports Newtonsoft.Json.Linq

' Stand-in for the Desk ticket server's data (see DeskServer.vbproj): operators, departments, products, canned
' responses, tickets and their replies, kept in memory as the JSON objects the agent side parses (004 DeskActions.Parse*).
Public Class DeskStore
    Public ReadOnly Operators As New List(Of JObject)
    Public ReadOnly Passwords As New Dictionary(Of String, String)   ' username -> password
    Public ReadOnly Departments As New List(Of JObject)
    Public ReadOnly Products As New List(Of JObject)
    Public ReadOnly Canned As New List(Of JObject)
    Public ReadOnly Tickets As New List(Of JObject)
    Public ReadOnly CustomFields As New List(Of JObject)   ' a new ticket's extra fields (field_code "cu")
    Public Const EntityName As String = "desk"
    Private _nextId As Integer = 1000

    Public Function NewId() As String
        SyncLock Me
            _nextId += 1
            Return _nextId.ToString()
        End SyncLock
    End Function

    Public Shared Function Stamp(d As Date) As String
        Return d.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
    End Function

    Public Sub AddOperator(id As String, username As String, email As String, password As String, role As String, ParamArray departments As String())
        Operators.Add(New JObject From {{"_id", id}, {"username", username}, {"email", email}, {"role", role}, {"status", "A"},
                                        {"online", "0"}, {"photo", ""}, {"signature", ""}, {"departments", New JArray(departments)}})
        Passwords(username) = password
    End Sub

    Public Function FindOperator(idOrName As String) As JObject
        Return Operators.FirstOrDefault(Function(o) CStr(o("_id")) = idOrName OrElse CStr(o("username")) = idOrName)
    End Function

    Public Function FindTicket(idOrCode As String) As JObject
        Return Tickets.FirstOrDefault(Function(t) CStr(t("_id")) = idOrCode OrElse CStr(t("ticket_code")) = idOrCode)
    End Function

    ''' <summary>A reply in the ticket's thread; it becomes the ticket's last reply.</summary>
    Public Function AddReply(ticket As JObject, fromId As String, fromName As String, isOp As Boolean, content As String, Optional isNote As Boolean = False, Optional cmsgid As String = "") As JObject
        Dim now = Date.UtcNow
        Dim reply As New JObject From {{"_id", NewId()}, {"ticket_id", ticket("_id")}, {"src", "E"}, {"content", content}, {"stripmsg", content},
            {"from", New JObject From {{"id", fromId}, {"name", fromName}, {"isOp", isOp}}}, {"postedon", Stamp(now)}, {"seen", New JArray()},
            {"att", New JArray()}, {"is_internal_note", isNote}, {"cmsgid", cmsgid}}
        DirectCast(ticket("reply"), JArray).Add(reply)
        ticket("reply_count") = DirectCast(ticket("reply"), JArray).Count
        ticket("last_replied") = New JObject From {{"src", "E"}, {"content", content}, {"name", fromName}, {"id", fromId}, {"date", Stamp(now)}, {"seen", New JArray()}}
        ticket("updatedon") = Stamp(now)
        ticket("c_updatedon") = Stamp(now)
        Return reply
    End Function

    Public Function AddTicket(subject As String, content As String, name As String, email As String, status As String, assignee As String, department As String, Optional product As String = "") As JObject
        Dim id = NewId()
        Dim t As New JObject From {{"_id", id}, {"ticket_code", CStr(Tickets.Count + 1)}, {"mailbox_id", "1"}, {"src", "E"}, {"name", name},
            {"subject", subject}, {"department_id", department}, {"department_pid", ""}, {"product_id", product},
            {"from", New JObject From {{"id", "c" & id}, {"name", name}, {"email", email}}}, {"entity_id", EntityName}, {"entityname", EntityName},
            {"postedon", Stamp(Date.UtcNow)}, {"status", status}, {"assignee", assignee}, {"reply", New JArray()}, {"tags", New JArray()},
            {"contacttags", New JArray()}, {"followers", New JArray()}, {"cc", New JArray()}, {"is_new", True}, {"mentions", New JArray()}}
        Tickets.Add(t)
        AddReply(t, "c" & id, name, False, content)
        Return t
    End Function

    ''' <summary>Tickets by status ("" = open, pending and in progress), newest first; department "0" (My Tickets) is
    ''' the tickets assigned to the asking operator.</summary>
    Public Function TicketsOf(status As String, department As String, userId As String) As List(Of JObject)
        Dim statuses = If(String.IsNullOrEmpty(status), {"O", "P", "H"}, {status})
        Return Tickets.Where(Function(t) statuses.Contains(CStr(t("status"))) AndAlso (String.IsNullOrEmpty(department) OrElse
                                 If(department = "0", CStr(t("assignee")) = userId, CStr(t("department_id")) = department))) _
                      .OrderByDescending(Function(t) CStr(t("updatedon"))).ToList()
    End Function

    Public Function Counts(department As String, userId As String) As JArray
        Dim a As New JArray()
        For Each s In {"O", "P", "H", "C", "S", "T"}
            a.Add(New JObject From {{"status", s}, {"count", TicketsOf(s, department, userId).Count}})
        Next
        a.Add(New JObject From {{"status", "M"}, {"count", Mentions(userId).Count}})
        Return a
    End Function

    Public Function Mentions(userId As String) As List(Of JObject)
        Return Tickets.Where(Function(t) DirectCast(t("mentions"), JArray).Any(Function(m) CStr(m) = userId)).ToList()
    End Function

    ''' <summary>A small help desk to start from: two operators, two departments, a product, a canned response, tickets.</summary>
    Public Shared Function Sample() As DeskStore
        Dim s As New DeskStore()
        s.Departments.Add(New JObject From {{"_id", "d1"}, {"parent_id", ""}, {"departmentname", "Support"}})
        s.Departments.Add(New JObject From {{"_id", "d2"}, {"parent_id", ""}, {"departmentname", "Sales"}})
        s.Products.Add(New JObject From {{"_id", "p1"}, {"name", "Messenger"}})
        s.AddOperator("op1", "agent", "agent@desk.test", "secret", "A", "d1", "d2")
        s.AddOperator("op2", "second", "second@desk.test", "secret", "O", "d1")
        s.Canned.Add(New JObject From {{"_id", "cr1"}, {"title", "Thanks"}, {"canned_text", "Thank you for writing to us."}, {"department", "d1"},
                                       {"created_date", Stamp(Date.UtcNow)}, {"updated_date", Stamp(Date.UtcNow)}, {"photo", New JArray()}})
        s.AddTicket("Cannot sign in", "The sign-in window stays grey.", "Ann", "ann@example.test", "O", "op1", "d1")
        s.AddTicket("Invoice copy", "Please send the March invoice again.", "Bob", "bob@example.test", "O", "", "d2")
        s.AddTicket("Crash on start", "It closes at once.", "Cid", "cid@example.test", "P", "op1", "d1")
        s.AddTicket("Waiting for logs", "Logs follow.", "Dee", "dee@example.test", "H", "op2", "d1")
        s.AddTicket("Old question", "Answered.", "Eve", "eve@example.test", "C", "op1", "d1")
        s.AddTicket("Buy now!!!", "Spam text.", "Spammer", "spam@example.test", "S", "", "d2")
        DirectCast(s.Tickets(1)("mentions"), JArray).Add("op1")
        s.Tickets(0)("visitor") = New JObject From {{"from", "firefox"}, {"os", "linux"}, {"pgDet", New JArray(New JObject From {{"url", "http://shop.example.test/help"}})}}
        s.CustomFields.Add(New JObject From {{"field_code", "cu"}, {"field_type", "textbox"}, {"field_name", "Order number"}, {"is_required", "0"}})
        s.CustomFields.Add(New JObject From {{"field_code", "cu"}, {"field_type", "dropdown"}, {"field_name", "Channel"}, {"is_required", "1"}, {"field_values", New JArray("Mail", "Phone")}})
        Return s
    End Function
End Class
