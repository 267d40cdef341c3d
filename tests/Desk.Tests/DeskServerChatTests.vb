Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports BELREDOR.Client
Imports DeskServer
Imports Xunit
Imports ChatMessage = BELREDOR.Packet.protocol.client.Message

''' <summary>The visitor chat through the server program: it loads the Desk's server half from Plugins; the agent's desk
''' account and the chat-service stand-in's address are stored while it runs (as 029's settings dialog stores them), the
''' account signs in at the agent's next sign-in to the server with 017's client and stays on through the plug-in request
''' (cmd 87) that loads the changed plug-in again, a visitor's line reaches the agent as a group chat and the agent's
''' answer reaches the visitor.</summary>
Public Class DeskServerChatTests

    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim until = Date.Now.AddSeconds(30)
        While Not condition()
            Assert.True(Date.Now < until, "timed out waiting for " & what)
            Threading.Thread.Sleep(50)
        End While
    End Sub

    <Fact>
    Public Sub AVisitorsLineReachesTheAgentAndTheAnswerReachesTheVisitor()
        Dim service As New ChatService(DeskStore.Sample())
        service.Start(0)
        Dim half = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELREDOR.Desk.Server.dll"))
        Try
            Using server As New ServerProcess()
                ServerProcess.CompanyUser(server.Folder, "sam")
                Dim ls As New BELREDOR.CALTANIA.LSDb(BELREDOR.CALTANIA.LSDb.SQLiteConnectionString(Path.Combine(server.Folder, "DraleZa.db3")))
                Dim samID = ls.GetUser("sam").UserID
                IO.File.WriteAllText(Path.Combine(server.Folder, "Plugins", "desk.cfg"),
                    "<ConfigOpt><ConfigValues><OptionName>Server</OptionName><OptionValue>127.0.0.1:" & service.Port & "</OptionValue></ConfigValues></ConfigOpt>")
                ' sam's desk account, as the Desk's settings dialog stores it (the password encrypted by the half).
                Dim secret = CStr(half.GetType("BELREDOR.Desk.ServerLog", True).GetMethod("EncryptStr").Invoke(Nothing, {"secret"}))
                Using db As New SQLiteConnection("Data Source=" & Path.Combine(server.Folder, "Plugins", "desk.db3")), cmd = db.CreateCommand()
                    db.Open()
                    cmd.CommandText = "INSERT INTO om_desk_user (om_user_id, username, password, error_message) VALUES (@id, 'agent', @pw, '')"
                    cmd.Parameters.AddWithValue("@id", samID)
                    cmd.Parameters.AddWithValue("@pw", secret)
                    cmd.ExecuteNonQuery()
                End Using
                ls.SaveSettings(ls.GetFirstCompanyID(), String.Empty, Now.ToString("s"), "PluginProcessDate", String.Empty)

                Dim received As New BlockingCollection(Of ChatMessage)
                Dim sam As XMPPClient = SignIn("sam", "sam-pw", received)
                Dim chatID As String = Nothing
                ' A chat goes to an agent signed in at the service; until the desk account is, the visitor tries again.
                WaitFor(Function()
                            If chatID Is Nothing OrElse service.GetChat(chatID).OperatorId Is Nothing Then chatID = service.StartChat("Ann", "ann@example.test", "Hello, my order is late")
                            Return service.GetChat(chatID).OperatorId IsNot Nothing
                        End Function, "the agent's desk sign-in at the chat service")
                Dim first As ChatMessage = Nothing
                Assert.True(received.TryTake(first, 30000), "the visitor's line never reached the agent")
                Assert.Equal("Hello, my order is late", first.Body)
                ' The client program's plug-in request, answered once the changed plug-in is loaded again: the chat goes on.
                Dim granted As New Threading.ManualResetEventSlim()
                AddHandler sam.OnMessage, Sub(s, m) If m.GetAttribute("cmd") = "87" Then granted.Set()
                Dim request As New ChatMessage With {.Type = BELREDOR.Packet.protocol.client.MessageType.data, .From = sam.MyJid}
                request.SetAttribute("mt", 5) : request.SetAttribute("cmd", 87)
                sam.Send(request)
                Assert.True(granted.Wait(30000), "no answer to the plug-in request")

                Dim answer As New ChatMessage(New BELREDOR.Packet.Jid(first.From.Bare), "It ships today") With {.Type = first.Type}
                sam.Send(answer)
                WaitFor(Function() service.GetChat(chatID).Messages.ToArray().Any(Function(m) CStr(m("from")) = "O" AndAlso CStr(m("msg")) = "It ships today"), "the answer at the visitor")
            End Using
        Finally
            service.Stop()
        End Try
    End Sub

    Private Shared Function SignIn(user As String, password As String, received As BlockingCollection(Of ChatMessage)) As XMPPClient
        Dim client As New XMPPClient With {.ServerIPs = "127.0.0.1:14120", .Username = user, .Password = password}
        Dim done As New Threading.ManualResetEventSlim()
        AddHandler client.OnLogin, Sub(s) done.Set()
        AddHandler client.OnAuthError, Sub(s, e) done.Set()
        AddHandler client.OnMessage, Sub(s, m) If m.Type = BELREDOR.Packet.protocol.client.MessageType.groupchat AndAlso Not String.IsNullOrEmpty(m.Body) Then received.Add(m)
        client.Connect()
        Assert.True(done.Wait(60000), "no answer to the sign-in of " & user)
        Return client
    End Function
End Class
