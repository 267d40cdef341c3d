Imports System.Reflection
Imports BELREDOR.RemoteServer.DB
Imports BELREDOR.RemoteServer.DB.SQLite
Imports Xunit

''' <summary>
''' 028 in the server program: the server loads it from its Plugins folder (027) and starts its chat module with
''' the server as its service host. Server A is the shipped configuration (plain client listener 127.0.0.1:14120);
''' server B has its own folder and ls.cfg (ports 14131-14139; without a plain listener, it takes clients on its
''' TLS listener, ListenApplicationServerPort, with the test certificate server.pfx).
''' </summary>
Public Class InterlinkServerTests
    ''' <summary>Runs an action on a server's plug-in store (OMRS.db3 beside it in the server's Plugins folder).</summary>
    Private Shared Sub OnStore(folder As String, action As Action)
        Dim own = BELREDOR.RemoteServer.DB.ModCommon.DDB
        BELREDOR.RemoteServer.DB.ModCommon.DDB = New RSDatabase(Path.Combine(folder, "Plugins", "OMRS.db3"))
        Try
            action()
        Finally
            BELREDOR.RemoteServer.DB.ModCommon.DDB = own
        End Try
    End Sub

    ''' <summary>The plug-in's own name and key, as partner servers know it.</summary>
    Private Shared Sub OwnSettings(folder As String, name As String, key As String)
        OnStore(folder, Sub()
                            Dim s As New RSSettings
                            s.AddSetting(RSSettingsType.IDENTIFICATION_NAME, name)
                            s.AddSetting(RSSettingsType.ACCESS_KEY, key)
                        End Sub)
    End Sub

    Private Shared Sub ServerA(folder As String)
        OwnSettings(folder, "Branch A", "key-a")
    End Sub

    Private Shared Sub ServerB(folder As String)
        OwnSettings(folder, "Branch B", "key-b")
        IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "server.pfx"), Path.Combine(folder, "server.pfx"))
        IO.File.WriteAllText(Path.Combine(folder, "ls.cfg"), "<?xml version=""1.0"" standalone=""yes""?><ConfigOpt>" & String.Concat(
            From kv In {"DatabaseType=D", "DBPath=", "LocalIPAddress=127.0.0.1", "NonSSL=False", "Certificate=server.pfx", "ListenApplicationServerPort=14131",
                        "ListenContactServerPort=14132", "ListenSwitchingServerPort=14134", "ListenWebServerIP=127.0.0.1", "ListenWebServerPort=14135",
                        "ListenWebAPIServerPort=14136", "ListenLogServerPort=14138", "ListenUDPServerPort=14139", "WebAPI=True", "ContactServer=", "SwitchingServer=", "LogServer="}
            Let p = kv.Split("="c) Select $"<ConfigValues Name=""{p(0)}"" Value=""{p(1)}"" />") & "</ConfigOpt>")
    End Sub

    ''' <summary>The admin form (AddRemoteServer), as an administrator uses it in the server's plug-in settings.</summary>
    Private Shared Function OpenForm() As AddRemoteServer
        ' The plug-in's ID, as the server makes it from the assembly's name (024 GetPluginID).
        Call New RDModule().Init(New TestPluginHost, BELREDOR.ValvaTec.Func.Encrypt("BELREDOR.RemoteServer", "PLUGIN_ENCRYPTION_KEY"))
        Dim f As New AddRemoteServer(0)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Shared Function Ctl(f As Form, name As String) As Control
        Return CType(f.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Control)
    End Function

    Private Shared Sub Run(f As Form, method As String, ParamArray args() As Object)
        f.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
        Application.DoEvents()
    End Sub

    Private Shared Sub Fill(f As Form, ip As String, name As String, key As String)
        Ctl(f, "txtRSServerIP").Text = ip
        Ctl(f, "txtRSIdentificationName").Text = name
        Ctl(f, "txtRSAccessKey").Text = key
    End Sub

    ''' <summary>The form's "Test" (TestAccount) against a server; returns the status it shows.</summary>
    Private Shared Function TestConnection(name As String, key As String) As String
        Using f = OpenForm()
            Fill(f, "127.0.0.1:14120", name, key)
            Run(f, "TestAccount")
            Dim until = Date.Now.AddSeconds(60)
            While Ctl(f, "lblStatus").Text = "Connecting..." AndAlso Date.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            Return Ctl(f, "lblStatus").Text
        End Using
    End Function

    Private Shared Function StoredServer(folder As String) As RSServerArgs
        Dim s As RSServerArgs = Nothing
        OnStore(folder, Sub() s = New RSServer().GetServers().Single())
        Return s
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim until = Date.Now.AddSeconds(60)
        While Not condition()
            Assert.True(Date.Now < until, "timed out waiting for " & what)
            Threading.Thread.Sleep(200)
        End While
    End Sub

    <Fact>
    Public Sub TheServerLoadsThePlugin_AndItsConnectionTestSignsIn()
        Using server As New ServerProcess(AddressOf ServerA)
            Assert.Equal("Success", TestConnection("Branch A", "key-a"))
            ' The server checks the key against the plug-in's own (CSActions.IsValidIdentificationName).
            Assert.Equal("Authentication Failed!", TestConnection("Branch A", "key-x"))
        End Using
    End Sub

    ''' <summary>A link to A as a partner's plug-in makes it (RActions.ConnectRemoteServer, "RS"): A answers its bind with the
    ''' link's Jid, and the link's sign-in goes on to its end (its stream host, its roster), so it is not timed out.</summary>
    <Fact>
    Public Sub ALinkIsBoundAndSignsInToItsEnd()
        Using a As New ServerProcess(AddressOf ServerA)
            OpenForm().Close()
            RActions.ConnectRemoteServer(New RSServerArgs With {.RemoteServerID = 1, .ServerIP = "127.0.0.1:14120", .IdentificationName = "Branch A", .AccessKey = "key-a"})
            Dim link = RemoteServerConnectionCollection.GetRemoteServerConnection(1).ServerUser.ExClient
            Dim roster As New Threading.ManualResetEventSlim()
            AddHandler link.OnRoster, Sub(s, r) roster.Set()
            Assert.True(roster.Wait(50000), "the link's sign-in did not reach its roster")
            Assert.NotNull(link.MyJid)
            RemoteServerConnectionCollection.DeleteRemoteServer(1)
        End Using
    End Sub

    ''' <summary>B's shared users come to A over B's link several times at once (as at a link's sign-in, when B also answers
    ''' A's details request): A keeps one account per user.</summary>
    <Fact>
    Public Sub APartnersUserListComingTwiceAtOnce_MakesOneAccountPerUser()
        Using a As New ServerProcess(Sub(folder)
                                         ServerA(folder)
                                         OnStore(folder, Sub() Call New RSServer().AddServer(0, "127.0.0.1:14131", "Branch B", "key-b", True, False))
                                     End Sub)
            OpenForm().Close()
            RActions.ConnectRemoteServer(New RSServerArgs With {.RemoteServerID = 1, .ServerIP = "127.0.0.1:14120", .IdentificationName = "Branch A", .AccessKey = "key-a"})
            Dim link = RemoteServerConnectionCollection.GetRemoteServerConnection(1).ServerUser
            WaitFor(Function() link.ExClient.MyJid IsNot Nothing, "the link's bind")
            Dim list = String.Join(";", Enumerable.Range(1, 10).Select(Function(i) $"{i}|u{i}|u{i}|k"))
            For Each body In {list, list, list, list, list & ";99|dan|dan|k"}
                Dim m As New BELREDOR.Packet.protocol.client.Message With {.Type = BELREDOR.Packet.protocol.client.MessageType.custom, .Id = "key-b", .Body = body}
                m.SetAttribute("cmd", 258) : m.SetAttribute("rscmd", CInt(BELREDOR.Plugin.RemoteServerCmd.SyncLocalUsers)) : m.SetAttribute("pluginid", PLUGIN_ID)
                link.Send(m)
            Next
            Dim partner = StoredServer(a.Folder).RemoteServerID
            WaitFor(Function() Db(a.Folder).GetUserListByRemoteServerID(partner).Any(Function(u) u.RemoteUserID = 99), "the last list")
            Assert.Equal(11, Db(a.Folder).GetUserListByRemoteServerID(partner).Length)
            RemoteServerConnectionCollection.DeleteRemoteServer(1)
        End Using
    End Sub

    <Fact>
    Public Sub ServerAAddsServerB_AndLinksToItFromItsStoredListAfterARestart()
        ' B is added in A's plug-in settings while B is not running: A's link fails and the store says why.
        Using a As New ServerProcess(Sub(folder)
                                         ServerA(folder)
                                         OnStore(folder, Sub()
                                                             Using f = OpenForm()
                                                                 Fill(f, "127.0.0.1:14131", "Branch B", "key-b")
                                                                 Run(f, "btnRSSave_Click", Nothing, EventArgs.Empty)
                                                             End Using
                                                         End Sub)
                                     End Sub)
            WaitFor(Function() StoredServer(a.Folder).ErrorMessage <> "", "A's failed link to B")
            Using b As New ServerProcess(AddressOf ServerB, 14131)
                a.Dispose()
                a.Start()
                ' After the restart A reads B from its store and signs in to it as a remote server ("RS").
                WaitFor(Function() StoredServer(a.Folder).ErrorMessage = "", "A's link to B")
                Assert.Equal({"127.0.0.1:14131", "Branch B", "key-b"}, {StoredServer(a.Folder).ServerIP, StoredServer(a.Folder).IdentificationName, StoredServer(a.Folder).AccessKey})
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ServerAsSharedUserListReachesServerBsPlugin_AsDoAShareAndADeleteBesideIt()
        ' Each server knows the other (its partner's name and key); A signs in to B and sends its shared users (SyncLocalUsers).
        Using b As New ServerProcess(Sub(folder)
                                         ServerB(folder)
                                         OnStore(folder, Sub() Call New RSServer().AddServer(0, "127.0.0.1:14120", "Branch A", "key-a", True, False))
                                     End Sub, 14131)
            Using a As New ServerProcess(Sub(folder)
                                             ServerA(folder)
                                             OnStore(folder, Sub() Call New RSServer().AddServer(0, "127.0.0.1:14131", "Branch B", "key-b", True, False))
                                         End Sub)
                ' B's link (024 RemoteServer) hands the list to B's plug-in, which takes it as A's users (RActions.ProcessRSDetailsResponse).
                WaitFor(Function() StoredServer(b.Folder).IsNew, "A's user list on B")
                ' A share and a delete beside the running server A (as 029 makes them) reach it at its next plug-in list.
                Dim catID = Db(a.Folder).GetUser(ServerProcess.CompanyUser(a.Folder, "cat")).UserID
                Dim cat = SignIn("127.0.0.1:14120", "cat")
                Dim bobGot As New Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement)
                Dim bob = SignIn("127.0.0.1:14131", ServerProcess.CompanyUser(b.Folder, "bob"), bobGot)
                ChangedBeside(a.Folder, cat, Sub() Call New RSUser().AddUsers(StoredServer(a.Folder).RemoteServerID, New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = catID, .AccessKey = "share-cat", .IsActive = True}}))
                WaitFor(Function() Db(b.Folder).GetUserListByRemoteServerID(StoredServer(b.Folder).RemoteServerID).Any(Function(u) u.RemoteUserID = catID), "cat's account on B")
                ' B's signed-in users are told to read the users again (cmd 254), so bob's list gets cat.
                Got(bobGot, Function(e) e.GetAttribute("cmd") = "254" AndAlso e.GetAttribute("process") = "UPDATECLIENT", "the change notice at bob")
                bob.Close()
                Assert.NotEqual(0, LinksTo(14131))
                ChangedBeside(a.Folder, cat, Sub() Call New RSServer().DeleteServer(StoredServer(a.Folder).RemoteServerID))
                WaitFor(Function() LinksTo(14131) = 0, "A's link to B dropped")
                cat.Close()
            End Using
        End Using
    End Sub

    ''' <summary>Signs in through 017's client; the client once signed in. What it receives goes to got.</summary>
    Private Shared Function SignIn(server As String, user As String, Optional got As Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement) = Nothing) As BELREDOR.Client.XMPPClient
        Dim c As New BELREDOR.Client.XMPPClient With {.ServerIPs = server, .Username = user, .Password = user & "-pw"}
        Dim done As New Threading.ManualResetEventSlim()
        AddHandler c.OnLogin, Sub(s) done.Set()
        If got IsNot Nothing Then
            AddHandler c.OnMessage, Sub(s, m) got.Enqueue(m)
            AddHandler c.OnPresence, Sub(s, p) got.Enqueue(p)
            AddHandler c.OnRoster, Sub(s, r) got.Enqueue(r)
            AddHandler c.OnIq, Sub(s, iq) got.Enqueue(iq)
        End If
        c.Connect()
        Assert.True(done.Wait(60000), "no answer to the sign-in of " & user)
        Return c
    End Function

    Private Shared Function Db(folder As String) As BELREDOR.CALTANIA.LSDb
        Return New BELREDOR.CALTANIA.LSDb(BELREDOR.CALTANIA.LSDb.SQLiteConnectionString(Path.Combine(folder, "DraleZa.db3")))
    End Function

    Private Shared Function Got(q As Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement), match As Func(Of BELREDOR.Packet.protocol.XElement, Boolean), what As String) As BELREDOR.Packet.protocol.XElement
        Dim until = Date.Now.AddSeconds(60)
        While Not q.Any(match)
            Assert.True(Date.Now < until, "timed out waiting for " & what & ": " & String.Join(" ", q.Select(Function(x) x.ToString())))
            Threading.Thread.Sleep(200)
        End While
        Return q.First(match)
    End Function

    Private Shared Function IsLine(e As BELREDOR.Packet.protocol.XElement, body As String) As Boolean
        Return TypeOf e Is BELREDOR.Packet.protocol.client.Message AndAlso CType(e, BELREDOR.Packet.protocol.client.Message).Body = body
    End Function

    Private Shared Function IsPresence(e As BELREDOR.Packet.protocol.XElement, from As String, available As Boolean) As Boolean
        Dim p = TryCast(e, BELREDOR.Packet.protocol.client.Presence)
        Return p IsNot Nothing AndAlso p.From IsNot Nothing AndAlso p.From.Bare = from AndAlso (p.Type = BELREDOR.Packet.protocol.client.PresenceType.unavailable) <> available
    End Function

    ''' <summary>
    ''' ann (on A, 127.0.0.1:14120) and bob (on B, TLS 127.0.0.1:14131) sign in: bob sees ann online (her account on B),
    ''' his line reaches her from his account on A (B shares him with A), whom she sees online, her answer reaches
    ''' him from her account on B, and each sees the other go offline.
    ''' </summary>
    Private Shared Sub ChatAcross(bFolder As String, annOnB As Long)
        Dim annGot As New Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement), bobGot As New Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement)
        Dim ann = SignIn("127.0.0.1:14120", "ann", annGot)
        ' Her session on B (RSU) takes B's status list once it is set up; what B sends it reaches her marked with the link (rsid).
        Got(annGot, Function(e) e.GetAttribute("cmd") = "46" AndAlso e.HasAttribute("rsid"), "ann's session on B")
        Dim bob = SignIn("127.0.0.1:14131", "bob", bobGot)
        Dim annAtBob = annOnB & "@" & bob.MyJid.Server
        ' bob's user list (the roster) holds ann's account; she is online there: her presence, or the status list (cmd 46,
        ' "jid/resource^..." of each user signed in) that the server sends after his sign-in.
        Got(bobGot, Function(e) TypeOf e Is BELREDOR.Packet.protocol.client.IQ AndAlso e.ToString().Contains("jid=""" & annAtBob & "/"), "ann in bob's user list")
        Got(bobGot, Function(e) IsPresence(e, annAtBob, True) OrElse (e.GetAttribute("cmd") = "46" AndAlso CType(e, BELREDOR.Packet.protocol.client.Message).Body.Contains(annAtBob & "/")), "ann online at bob")
        bob.Send(New BELREDOR.Packet.protocol.client.Message(New BELREDOR.Packet.Jid(annAtBob), BELREDOR.Packet.protocol.client.MessageType.chat, "hello ann"))
        Dim bobAtAnn = Got(annGot, Function(e) IsLine(e, "hello ann"), "bob's line at ann").From.Bare
        Got(annGot, Function(e) IsPresence(e, bobAtAnn, True), "bob online at ann")
        ann.Send(New BELREDOR.Packet.protocol.client.Message(New BELREDOR.Packet.Jid(bobAtAnn), BELREDOR.Packet.protocol.client.MessageType.chat, "hi bob"))
        Assert.Equal(annAtBob, Got(bobGot, Function(e) IsLine(e, "hi bob"), "ann's answer at bob").From.Bare)
        bob.Close()
        Got(annGot, Function(e) IsPresence(e, bobAtAnn, False), "bob offline at ann")
        bob = SignIn("127.0.0.1:14131", "bob", bobGot)
        ann.Close()
        Got(bobGot, Function(e) IsPresence(e, annAtBob, False), "ann offline at bob")
        ' ann signs in again: her first line and file reach bob before he writes again.
        annGot = New Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement)
        ann = SignIn("127.0.0.1:14120", "ann", annGot)
        Got(annGot, Function(e) e.GetAttribute("cmd") = "46" AndAlso e.HasAttribute("rsid"), "ann's session on B again")
        ann.Send(New BELREDOR.Packet.protocol.client.Message(New BELREDOR.Packet.Jid(bobAtAnn), BELREDOR.Packet.protocol.client.MessageType.chat, "again bob"))
        Got(bobGot, Function(e) IsLine(e, "again bob"), "ann's first line after her sign-in at bob")
        SendFileAcross(ann, bobAtAnn, bob, bobGot, annAtBob)
        ann.Close()
        bob.Close()
    End Sub

    ''' <summary>
    ''' ann offers a file to bob's user of A's plug-in as her client does when files are kept on the server (serverfirst): A
    ''' takes it on its relay (14124), A's plug-in offers it to bob from her account on B, and he takes it from B's relay
    ''' under its own name with the same bytes.
    ''' </summary>
    Private Shared Sub SendFileAcross(ann As BELREDOR.Client.XMPPClient, bobAtAnn As String, bob As BELREDOR.Client.XMPPClient, bobGot As Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement), annAtBob As String)
        TakeFile(bob, bobGot, annAtBob, KeepFileOnA(ann, bobAtAnn))
    End Sub

    ''' <summary>ann's file (across.bin) to bobAtAnn, as her client sends it when files are kept on the server; its bytes, once A
    ''' has them all (its relay closes the upload).</summary>
    Private Shared Function KeepFileOnA(ann As BELREDOR.Client.XMPPClient, bobAtAnn As String) As Byte()
        Dim data(20000) As Byte
        Call New Random(7).NextBytes(data)
        Dim offer As New BELREDOR.Packet.protocol.advanced.SIIq(BELREDOR.Packet.protocol.client.IqType.set) With {.To = New BELREDOR.Packet.Jid(bobAtAnn & "/om")}
        offer.SI.Id = Guid.NewGuid().ToString()
        offer.SI.File = New BELREDOR.Packet.protocol.advanced.File("across.bin", data.Length)
        offer.SI.Profile = "http://jabber.org/protocol/si/profile/file-transfer"
        offer.SetAttribute("hash", offer.SI.Id & "-hash")
        offer.SetAttribute("serverfirst", "1")
        ' As her client, she sends her stream hosts once the offer is accepted (the server's accept, which keeps it), and the
        ' file once the server names the stream host it uses (its relay).
        Dim hosts As New BELREDOR.Packet.protocol.advanced.ByteStreamIq(BELREDOR.Packet.protocol.client.IqType.set) With {.To = offer.To}
        hosts.Query.Sid = offer.SI.Id
        Dim accepted As New Threading.ManualResetEventSlim(), hostUsed As New Threading.ManualResetEventSlim()
        AddHandler ann.OnIq, Sub(s, iq)
                                 If iq.Id = offer.Id AndAlso iq.Type = BELREDOR.Packet.protocol.client.IqType.result Then accepted.Set()
                                 If iq.Id = hosts.Id AndAlso iq.Type = BELREDOR.Packet.protocol.client.IqType.result Then hostUsed.Set()
                             End Sub
        ann.Send(offer)
        Assert.True(accepted.Wait(60000), "the accept of ann's offer")
        ann.Send(hosts)
        Assert.True(hostUsed.Wait(60000), "the stream host used for ann's file")
        Dim up As New BELREDOR.File.FileSocket, stored As New Threading.ManualResetEventSlim()
        AddHandler up.Connected, Sub(s) s.Send(data)
        AddHandler up.Disconnected, Sub(s, e) stored.Set()
        up.Connect("127.0.0.1", 14124, offer.GetAttribute("hash"))
        Assert.True(stored.Wait(60000), "ann's file on A")
        Return data
    End Function

    ''' <summary>The file is offered to bob from annAtBob under the name ann sent; he takes it as his client does.</summary>
    Private Shared Sub TakeFile(bob As BELREDOR.Client.XMPPClient, bobGot As Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement), annAtBob As String, data As Byte())
        Dim atBob = Got(bobGot, Function(e) TypeOf e Is BELREDOR.Packet.protocol.client.IQ AndAlso e.ToString().Contains("across.bin"), "ann's file offered to bob")
        Assert.Equal(annAtBob, CType(atBob, BELREDOR.Packet.protocol.client.IQ).From.Bare)
        Assert.Equal("across.bin", CType(atBob, BELREDOR.Packet.protocol.client.IQ).SelectSingleElement(Of BELREDOR.Packet.protocol.advanced.SI)().File.Name)
        ' bob takes it as his client does: his accept picks the bytestream method, he names the stream host he uses from
        ' her hosts and reads the file from B's relay with the offer's hash.
        Dim accept As New BELREDOR.Packet.protocol.advanced.SIIq(BELREDOR.Packet.protocol.client.IqType.result) With {.Id = atBob.Id, .To = atBob.From}
        accept.SI.Id = CType(atBob, BELREDOR.Packet.protocol.client.IQ).SelectSingleElement(Of BELREDOR.Packet.protocol.advanced.SI)().Id
        Dim method As New BELREDOR.Packet.protocol.x.Field With {.Var = "stream-method"}
        method.AddValue("http://jabber.org/protocol/bytestreams")
        Dim form As New BELREDOR.Packet.protocol.x.Data With {.Type = BELREDOR.Packet.protocol.x.XDataFormType.submit}
        form.AddField(method)
        accept.SI.FeatureNeg = New BELREDOR.Packet.protocol.advanced.FeatureNeg With {.Data = form}
        bob.Send(accept)
        Dim hostsAtBob = CType(Got(bobGot, Function(e) TypeOf e Is BELREDOR.Packet.protocol.client.IQ AndAlso TypeOf CType(e, BELREDOR.Packet.protocol.client.IQ).Query Is BELREDOR.Packet.protocol.advanced.ByteStream AndAlso e.From.Bare = annAtBob, "her stream hosts at bob"), BELREDOR.Packet.protocol.client.IQ)
        Dim host = CType(hostsAtBob.Query, BELREDOR.Packet.protocol.advanced.ByteStream).GetStreamHosts().First()
        Dim received As New IO.MemoryStream, done As New Threading.ManualResetEventSlim()
        Dim down As New BELREDOR.File.FileSocket
        AddHandler down.Received, Sub(s, b)
                                      SyncLock received
                                          received.Write(b, 0, b.Length)
                                          If received.Length >= data.Length Then done.Set()
                                      End SyncLock
                                  End Sub
        AddHandler down.Connected, Sub(s)
                                       Dim used As New BELREDOR.Packet.protocol.advanced.ByteStreamIq(BELREDOR.Packet.protocol.client.IqType.result) With {.Id = hostsAtBob.Id, .To = hostsAtBob.From}
                                       used.Query.Sid = accept.SI.Id
                                       used.Query.StreamHostUsed = New BELREDOR.Packet.protocol.advanced.StreamHostUsed(host.Jid)
                                       bob.Send(used)
                                   End Sub
        down.Connect(host.Host, host.Port, atBob.GetAttribute("hash"))
        Assert.True(done.Wait(60000), "the file's bytes at bob: " & received.Length)
        Assert.Equal(data, received.ToArray())
        down.CloseConnection()
    End Sub

    <Fact>
    Public Sub AUserSharedWithBIsAnAccountOfB_ChatsWithBsUser_AlsoAfterARestart_DroppedWhenNoLongerShared()
        Using a As New ServerProcess(Sub(folder)
                                         ServerA(folder)
                                         OnStore(folder, Sub() Call New RSServer().AddServer(0, "127.0.0.1:14131", "Branch B", "key-b", True, False))
                                     End Sub)
            ServerProcess.CompanyUser(a.Folder, "ann")
            Dim annID = Db(a.Folder).GetUser("ann").UserID
            ' ann is shared with B, as the plug-in's settings form stores a share (a key of its own).
            OnStore(a.Folder, Sub() Call New RSUser().AddUsers(StoredServer(a.Folder).RemoteServerID,
                                                                New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = annID, .AccessKey = "share-ann", .IsActive = True}}))
            Using b As New ServerProcess(Sub(folder)
                                             ServerB(folder)
                                             OnStore(folder, Sub() Call New RSServer().AddServer(0, "127.0.0.1:14120", "Branch A", "key-a", True, False))
                                         End Sub, 14131)
                ServerProcess.CompanyUser(b.Folder, "bob")
                ' bob is shared with A, as ann with B.
                Dim aOnB = StoredServer(b.Folder).RemoteServerID, bobID = Db(b.Folder).GetUser("bob").UserID
                OnStore(b.Folder, Sub() Call New RSUser().AddUsers(aOnB, New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = bobID, .AccessKey = "share-bob", .IsActive = True}}))
                ' B's company is the first one at its start (bob's); A links to B again and sends its shared users.
                b.Dispose() : b.Start()
                a.Dispose() : a.Start()
                WaitFor(Function() Db(a.Folder).GetUserListByRemoteServerID(StoredServer(a.Folder).RemoteServerID).Any(Function(u) u.RemoteUserID = bobID), "bob's account on A")
                WaitFor(Function() Db(b.Folder).GetUserListByRemoteServerID(aOnB).Any(Function(u) u.RemoteUserID = annID AndAlso u.CompanyID.HasValue), "ann's account on B")
                Dim account = Db(b.Folder).GetUserListByRemoteServerID(aOnB).Single()
                Assert.Equal({CStr(annID), "ann", CStr(Db(b.Folder).GetUser("bob").CompanyID)}, {account.LoginName, account.DisplayName, CStr(account.CompanyID)})

                ' ann's sign-in to A signs her in to B (RSU: her id and the share key) under her account there.
                ChatAcross(b.Folder, account.UserID)

                ' Both servers start again: the link, the share and the account come back from their stores.
                b.Dispose() : b.Start()
                a.Dispose() : a.Start()
                ChatAcross(b.Folder, account.UserID)

                ' ann no longer shared: A sends its list again at its next link, and B drops her account.
                OnStore(a.Folder, Sub() Call New RSUser().AddUsers(StoredServer(a.Folder).RemoteServerID, New List(Of RSUserArgs)))
                a.Dispose() : a.Start()
                WaitFor(Function() Not Db(b.Folder).GetUserListByRemoteServerID(aOnB).Any(), "ann's account dropped on B")
            End Using
        End Using
    End Sub

    ''' <summary>A change as 029 makes it beside the running server A: the interlink's store changed and the plug-in date
    ''' stamped (its host's UpdatePluginToAll); at A's next plug-in list (a client's cmd 87) its interlink takes it.</summary>
    Private Shared Sub ChangedBeside(folder As String, user As BELREDOR.Client.XMPPClient, change As Action)
        OnStore(folder, change)
        Db(folder).SaveSettings(Db(folder).GetFirstCompanyID(), String.Empty, Now.ToString("o"), "PluginProcessDate", String.Empty)
        Dim m As New BELREDOR.Packet.protocol.client.Message With {.Type = BELREDOR.Packet.protocol.client.MessageType.data, .From = user.MyJid}
        m.SetAttribute("mt", 5)
        m.SetAttribute("cmd", 87)
        user.Send(m)
    End Sub

    ''' <summary>
    ''' ann (A) and bob (B) are signed in when each server's partner and share are added beside it (as 029 saves them) and
    ''' taken at its next plug-in list: their sessions on the partner start, so each sees the other's account online. check
    ''' gets ann, bob's account on A, bob, what bob receives and ann's account on B.
    ''' </summary>
    Private Shared Sub PartnersAddedWhileSignedIn(check As Action(Of BELREDOR.Client.XMPPClient, String, BELREDOR.Client.XMPPClient, Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement), String))
        Using a As New ServerProcess(AddressOf ServerA), b As New ServerProcess(AddressOf ServerB, 14131)
            Dim annGot As New Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement), bobGot As New Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement)
            Dim ann = SignIn("127.0.0.1:14120", ServerProcess.CompanyUser(a.Folder, "ann"), annGot)
            ServerProcess.CompanyUser(a.Folder, "cat")
            Dim bob = SignIn("127.0.0.1:14131", ServerProcess.CompanyUser(b.Folder, "bob"), bobGot)
            For Each x In {(a.Folder, ann, "127.0.0.1:14131", "Branch B", "key-b", "ann"), (b.Folder, bob, "127.0.0.1:14120", "Branch A", "key-a", "bob")}
                Dim id = Db(x.Item1).GetUser(x.Item6).UserID
                ChangedBeside(x.Item1, x.Item2, Sub() Call New RSUser().AddUsers(New RSServer().AddServer(0, x.Item3, x.Item4, x.Item5, True, False),
                                                                                  New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = id, .AccessKey = "share-" & x.Item6, .IsActive = True}}))
            Next
            WaitFor(Function() Db(a.Folder).GetUserListByRemoteServerID(StoredServer(a.Folder).RemoteServerID).Any(), "bob's account on A")
            WaitFor(Function() Db(b.Folder).GetUserListByRemoteServerID(StoredServer(b.Folder).RemoteServerID).Any(), "ann's account on B")
            Dim bobOnA = Db(a.Folder).GetUserListByRemoteServerID(StoredServer(a.Folder).RemoteServerID).Single().UserID & "@" & ann.MyJid.Server
            Dim annOnB = Db(b.Folder).GetUserListByRemoteServerID(StoredServer(b.Folder).RemoteServerID).Single().UserID & "@" & bob.MyJid.Server
            Got(annGot, Function(e) IsPresence(e, bobOnA, True), "bob online at ann")
            Got(bobGot, Function(e) IsPresence(e, annOnB, True), "ann online at bob")
            check(ann, bobOnA, bob, bobGot, annOnB)
            ann.Close()
            bob.Close()
        End Using
    End Sub

    ''' <summary>ann's line arrives at once, from her account on B (the user bob's list shows), not from a plug-in user.</summary>
    <Fact>
    Public Sub APartnerAddedWhileUsersAreSignedIn_ShowsThemOnlineToEachOther_AndALineArrivesAtOnceFromHerAccount()
        PartnersAddedWhileSignedIn(Sub(ann, bobOnA, bob, bobGot, annOnB)
                                       ann.Send(New BELREDOR.Packet.protocol.client.Message(New BELREDOR.Packet.Jid(bobOnA), BELREDOR.Packet.protocol.client.MessageType.chat, "hello bob"))
                                       Assert.Equal(annOnB, Got(bobGot, Function(e) IsLine(e, "hello bob"), "ann's line at bob").From.Bare)
                                   End Sub)
    End Sub

    ''' <summary>cat, whom A does not share with B, writes to bob's account on A: her line reaches no user of B (B has no account
    ''' for her), while ann's, sent after it, reaches bob.</summary>
    <Fact>
    Public Sub AUserNotSharedWithThePartner_DoesNotReachItsUsers()
        PartnersAddedWhileSignedIn(Sub(ann, bobOnA, bob, bobGot, annOnB)
                                       Dim cat = SignIn("127.0.0.1:14120", "cat")
                                       cat.Send(New BELREDOR.Packet.protocol.client.Message(New BELREDOR.Packet.Jid(bobOnA), BELREDOR.Packet.protocol.client.MessageType.chat, "from cat"))
                                       ann.Send(New BELREDOR.Packet.protocol.client.Message(New BELREDOR.Packet.Jid(bobOnA), BELREDOR.Packet.protocol.client.MessageType.chat, "from ann"))
                                       Got(bobGot, Function(e) IsLine(e, "from ann"), "ann's line at bob")
                                       Threading.Thread.Sleep(2000)
                                       Assert.DoesNotContain(bobGot, Function(e) IsLine(e, "from cat"))
                                       cat.Close()
                                   End Sub)
    End Sub

    ''' <summary>cat, whom A does not share with B, signs in: her user list (the roster and its statuses, cmd 46) holds ann
    ''' but not bob's account.</summary>
    <Fact>
    Public Sub AUserNotSharedWithThePartner_DoesNotListItsUsers()
        PartnersAddedWhileSignedIn(Sub(ann, bobOnA, bob, bobGot, annOnB)
                                       Dim catGot As New Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement)
                                       Dim cat = SignIn("127.0.0.1:14120", "cat", catGot)
                                       Dim list = Got(catGot, Function(e) TypeOf e Is BELREDOR.Packet.protocol.client.IQ AndAlso e.ToString().Contains("jid=""" & ann.MyJid.Bare & "/"), "cat's user list").ToString()
                                       Assert.DoesNotContain(bobOnA & "/", list & Got(catGot, Function(e) e.GetAttribute("cmd") = "46", "cat's statuses").ToString())
                                       cat.Close()
                                   End Sub)
    End Sub

    ''' <summary>ann's client offers a file to bob's account on A (the user her list shows): bob is offered it under its own name
    ''' and gets the same bytes from B.</summary>
    <Fact>
    Public Sub AFileToAPartnerUsersAccount_ReachesHimUnderItsName()
        PartnersAddedWhileSignedIn(Sub(ann, bobOnA, bob, bobGot, annOnB) SendFileAcross(ann, bobOnA, bob, bobGot, annOnB))
    End Sub

    ''' <summary>ann signs in again and offers bob the file at once, while her session on B is still signing in: it reaches him.</summary>
    <Fact>
    Public Sub AFileRightAfterTheSendersSignIn_ReachesThePartnersUser()
        PartnersAddedWhileSignedIn(Sub(ann, bobOnA, bob, bobGot, annOnB)
                                       ann.Close()
                                       SendFileAcross(SignIn("127.0.0.1:14120", "ann"), bobOnA, bob, bobGot, annOnB)
                                   End Sub)
    End Sub

    ''' <summary>bob is signed out (his session on A closed) when ann offers him a file, which A keeps for his account: at his next
    ''' sign-in to B it is offered to him and he gets the same bytes; where ann has signed out too (her session on B closed), once
    ''' she signs in again.</summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AFileKeptForASignedOutPartnerUser_ReachesHimOnceBothAreSignedIn(senderSignsOut As Boolean)
        PartnersAddedWhileSignedIn(Sub(ann, bobOnA, bob, bobGot, annOnB)
                                       Dim gone As New Threading.ManualResetEventSlim()
                                       AddHandler ann.OnPresence, Sub(s, p) If IsPresence(p, bobOnA, False) Then gone.Set()
                                       bob.Close()
                                       Assert.True(gone.Wait(60000), "bob offline at ann")
                                       Dim data = KeepFileOnA(ann, bobOnA)
                                       If senderSignsOut Then
                                           Dim links = LinksTo(14131)
                                           ann.Close()
                                           WaitFor(Function() LinksTo(14131) < links, "ann's session on B closed")
                                       End If
                                       Dim gotAgain As New Concurrent.ConcurrentQueue(Of BELREDOR.Packet.protocol.XElement)
                                       Dim again = SignIn("127.0.0.1:14131", "bob", gotAgain)
                                       If senderSignsOut Then
                                           ' His session on A has asked for its rooms (cmd 44), when A looks at what it keeps for him.
                                           Got(gotAgain, Function(e) e.GetAttribute("cmd") = "44" AndAlso e.HasAttribute("rsid"), "bob's session on A")
                                           ann = SignIn("127.0.0.1:14120", "ann")
                                       End If
                                       TakeFile(again, gotAgain, annOnB, data)
                                       If senderSignsOut Then ann.Close()
                                       again.Close()
                                   End Sub)
    End Sub

    Private Shared Function LinksTo(port As Integer) As Integer
        Return Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = port AndAlso c.State = Net.NetworkInformation.TcpState.Established)
    End Function
End Class
