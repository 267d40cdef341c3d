Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

' Stand-in for the visitor live-chat service that the Desk's server half signs its agents in to (004 AnonymousOperator
' and Actions; default cp.chatservice.example:8088, desk.cfg key "Server": point it at 127.0.0.1:port). JSON objects
' with no separator both ways. Agents sign in with the ticket store's operators (AUTH, TESTCONN); visitors and their
' messages are kept in memory. A visitor starts a chat, writes and leaves through StartChat/VisitorSays/VisitorLeaves
' (Program: "name: text" lines on the console).
Public Class ChatService
    Public ReadOnly Store As DeskStore
    Public Property Port As Integer
    Private _listener As TcpListener
    Private ReadOnly _agents As New List(Of Agent)
    Private ReadOnly _chats As New Dictionary(Of String, Chat)

    Private Class Agent
        Public Client As TcpClient
        Public OperatorId As String
        Public Name As String
        Public Status As String = "1"
    End Class

    ''' <summary>One visitor's chat: the agent it went to and the messages both ways ({from "V"/"O", name, msg, time}).</summary>
    Public Class Chat
        Public Id As String
        Public Visitor As String
        Public Email As String
        Public Page As String
        Public OperatorId As String
        Public Closed As Boolean
        Public ReadOnly Messages As New List(Of JObject)
    End Class

    Public Sub New(store As DeskStore)
        Me.Store = store
    End Sub

    ''' <summary>Listens on 127.0.0.1; a port of 0 takes a free one (read Port afterwards).</summary>
    Public Sub Start(port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Me.Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True} : t.Start()
    End Sub

    Public Sub [Stop]()
        Try : _listener.Stop() : Catch : End Try
        SyncLock _agents
            For Each a In _agents : a.Client.Close() : Next
            _agents.Clear()
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim a As New Agent With {.Client = _listener.AcceptTcpClient()}
                SyncLock _agents : _agents.Add(a) : End SyncLock
                Dim t As New Threading.Thread(Sub() ReadLoop(a)) With {.IsBackground = True} : t.Start()
            Loop
        Catch
        End Try
    End Sub

    Private Sub ReadLoop(a As Agent)
        Try
            Using reader As New JsonTextReader(New IO.StreamReader(a.Client.GetStream(), Encoding.UTF8)) With {.SupportMultipleContent = True}
                While reader.Read()
                    Dim r = JObject.Load(reader)
                    SyncLock _chats : Handle(a, r) : End SyncLock
                End While
            End Using
        Catch
        End Try
        SyncLock _agents : _agents.Remove(a) : End SyncLock
        a.Client.Close()
    End Sub

    Private Sub Send(a As Agent, type As String, ParamArray pairs As Object())
        Dim o As New JObject From {{"type", type}}
        For i = 0 To pairs.Length - 2 Step 2
            o(CStr(pairs(i))) = If(TypeOf pairs(i + 1) Is JToken, DirectCast(pairs(i + 1), JToken), JToken.FromObject(If(pairs(i + 1), "")))
        Next
        Try
            Dim b = Encoding.UTF8.GetBytes(o.ToString(Formatting.None))
            SyncLock a
                a.Client.GetStream().Write(b, 0, b.Length)
            End SyncLock
        Catch
        End Try
    End Sub

    Private Function FindAgent(operatorId As String) As Agent
        SyncLock _agents
            Return _agents.FirstOrDefault(Function(x) x.OperatorId IsNot Nothing AndAlso x.OperatorId = operatorId)
        End SyncLock
    End Function

    Private Shared Function Str(r As JObject, key As String) As String
        Dim v = r(key)
        Return If(v Is Nothing OrElse v.Type = JTokenType.Null, "", v.ToString())
    End Function

    Private Sub Handle(a As Agent, r As JObject)
        Dim type = Str(r, "type").ToUpperInvariant()
        If type = "AUTH" OrElse type = "TESTCONN" Then
            Dim op = Store.FindOperator(Str(r, "username"))
            If op Is Nothing OrElse Store.Passwords(CStr(op("username"))) <> Str(r, "password") Then
                Send(a, "ERROR", "msg", "Invalid username or password")
            ElseIf type = "TESTCONN" Then
                Send(a, "AUTH_SUCCESS")
            Else
                a.OperatorId = CStr(op("_id")) : a.Name = CStr(op("username"))
                Send(a, "AUTH_SUCCESS", "accesstoken", Guid.NewGuid().ToString("N"), "username", a.Name, "user_id", a.OperatorId)
            End If
            Return
        End If
        If a.OperatorId Is Nothing Then Send(a, "ERROR", "msg", "Not signed in") : Return
        Dim c As Chat = Nothing
        _chats.TryGetValue(Str(r, "chatsession_id"), c)
        Select Case type
            Case "PING" : Send(a, "PONG")
            Case "CS" : a.Status = Str(r, "status")
            Case "OT" : a.OperatorId = Nothing
            Case "RCS"   ' the agent takes the chat: its details and the messages so far
                If c Is Nothing Then Return
                c.OperatorId = a.OperatorId
                Send(a, "RCS", "istcp", True, "chatsession_id", c.Id, "visitorname", c.Visitor, "visitoremail", c.Email,
                     "previousmsg", New JArray(c.Messages.Select(Function(m, i) New JObject From {{"_id", i.ToString()}, {"type", m("from")}, {"oid", c.OperatorId},
                                                                                               {"msg", m("msg")}, {"time", m("time")}, {"name", m("name")}})))
            Case "GP" : If c IsNot Nothing Then Send(a, "SP", "chatsession_id", c.Id, "msg", New JArray(New JObject From {{"url", c.Page}}))
            Case "OC"   ' an agent's line: kept in the chat and shown on the console, where the visitor writes
                If c IsNot Nothing Then AddMessage(c, "O", a.Name, Str(r, "msg")) : Console.WriteLine("{0} to {1}: {2}", a.Name, c.Visitor, Str(r, "msg"))
            Case "RC" : If c IsNot Nothing Then c.Closed = True
            Case "OPC"   ' agent to agent: to the other agent, as from this one
                Dim other = FindAgent(Str(r, "chatsession_id"))
                If other IsNot Nothing Then Send(other, "OPC", "chatsession_id", a.OperatorId, "user_id", a.OperatorId, "name", a.Name, "msg", Str(r, "msg"))
        End Select
    End Sub

    Private Shared Sub AddMessage(c As Chat, from As String, name As String, msg As String)
        c.Messages.Add(New JObject From {{"from", from}, {"name", name}, {"msg", msg}, {"time", DeskStore.Stamp(Date.UtcNow)}})
    End Sub

    ''' <summary>A visitor opens a chat; it goes to the first signed-in agent who is not away. Returns the chat session ID.</summary>
    Public Function StartChat(visitor As String, email As String, msg As String, Optional page As String = "http://127.0.0.1/") As String
        SyncLock _chats
            Dim c As New Chat With {.Id = "cs" & Store.NewId(), .Visitor = visitor, .Email = email, .Page = page}
            AddMessage(c, "V", visitor, msg)
            _chats(c.Id) = c
            Dim a As Agent
            SyncLock _agents : a = _agents.FirstOrDefault(Function(x) x.OperatorId IsNot Nothing AndAlso x.Status <> "A") : End SyncLock
            If a IsNot Nothing Then
                c.OperatorId = a.OperatorId
                Send(a, "SOCS", "chatsession_id", c.Id, "name", visitor, "visitoremail", email, "loc", "", "country", "", "msg", msg)
            End If
            Return c.Id
        End SyncLock
    End Function

    Public Sub VisitorSays(chatId As String, msg As String)
        SyncLock _chats
            Dim c = _chats(chatId)
            AddMessage(c, "V", c.Visitor, msg)
            Dim a = FindAgent(c.OperatorId)
            If a IsNot Nothing Then Send(a, "VC", "from", "V", "chatsession_id", c.Id, "name", c.Visitor, "msg", msg)
        End SyncLock
    End Sub

    Public Sub VisitorLeaves(chatId As String)
        SyncLock _chats
            Dim c = _chats(chatId)
            c.Closed = True
            Dim a = FindAgent(c.OperatorId)
            If a IsNot Nothing Then Send(a, "CL", "from", "V", "chatsession_id", c.Id, "name", c.Visitor)
        End SyncLock
    End Sub

    Public Function GetChat(chatId As String) As Chat
        SyncLock _chats
            Return _chats(chatId)
        End SyncLock
    End Function

    Public Function FindChat(visitor As String) As Chat
        SyncLock _chats
            Return _chats.Values.LastOrDefault(Function(c) c.Visitor = visitor AndAlso Not c.Closed)
        End SyncLock
    End Function
End Class
