Imports BELREDOR.Packet.protocol.client
Imports BELREDOR.RemoteServer.DB.SQLite
Imports Xunit

Partial Public Class InterlinkServerTests
    ''' <summary>A server's own name and key for partners, in rs.cfg beside its plug-in.</summary>
    Private Shared Sub OwnConfig(folder As String, name As String, key As String)
        IO.File.WriteAllText(Path.Combine(folder, "Plugins", "rs.cfg"), "<ConfigOpt>" &
            $"<ConfigValues Name=""identification_name"" Value=""{name}"" /><ConfigValues Name=""access_key"" Value=""{key}"" /></ConfigOpt>")
    End Sub

    ''' <summary>A command of the server's host to the interlink (PluginAction.RemoteServerCommand), handed to its chat module
    ''' as a signed-in user's interlink request is (mt 9 with rsid).</summary>
    Private Shared Sub Command(user As BELREDOR.Client.XMPPClient, rscmd As Integer, rsid As Long, id As String, body As String)
        Dim m As New Message With {.Type = MessageType.data, .Id = id, .Body = body}
        For Each kv In {({"cmd", "258"}), ({"rscmd", CStr(rscmd)}), ({"owner", "1"}), ({"mt", "9"}), ({"rsid", CStr(rsid)}),
                        ({"pluginid", BELREDOR.ValvaTec.Func.Encrypt("BELREDOR.RemoteServer", "PLUGIN_ENCRYPTION_KEY")})}
            m.SetAttribute(kv(0), kv(1))
        Next
        user.Send(m)
    End Sub

    ''' <summary>
    ''' 028's refresh (its host's RefreshRemoteServerDetails, Id "server id^key") on a server that has itself as its partner
    ''' (two servers on one host link over TLS, on which Mono's client holds back a write from another thread while its read
    ''' waits): the server asks the partner for its details, and the answer brings the user shared since the link was made,
    ''' as an account. Its own name and key come from its rs.cfg (its link signs in with them).
    ''' </summary>
    <Fact>
    Public Sub ARefreshBringsTheUserSharedSinceTheLinkWasMade()
        Using a As New ServerProcess(Sub(folder)
                                         OwnConfig(folder, "Branch A", "key-a")
                                         OnStore(folder, Sub() Call New RSServer().AddServer(0, "127.0.0.1:14120", "Branch A", "key-a", True, False))
                                     End Sub)
            Dim annID = Db(a.Folder).GetUser(ServerProcess.CompanyUser(a.Folder, "ann")).UserID
            Dim partner = StoredServer(a.Folder).RemoteServerID
            Dim ann = SignIn("127.0.0.1:14120", "ann")
            ' The link (the server was not listening yet when its plug-in started) is made again as the host's reconnect asks.
            Command(ann, 17, partner, CStr(partner), "key-a")
            WaitFor(Function() StoredServer(a.Folder).IsNew, "the link")
            ' Its answer to the link's own details request (a second list, after IsNew) is let come before the share.
            Threading.Thread.Sleep(2000)
            OnStore(a.Folder, Sub() Call New RSUser().AddUsers(partner, New List(Of RSUserArgs) From {New RSUserArgs With {.OMUserID = annID, .AccessKey = "share-ann", .IsActive = True}}))
            Threading.Thread.Sleep(2000)
            Assert.False(Db(a.Folder).GetUserListByRemoteServerID(partner).Any())

            Command(ann, 11, partner, $"{partner}^key-a", $"{partner}^key-a")
            WaitFor(Function() Db(a.Folder).GetUserListByRemoteServerID(partner).Any(Function(u) u.RemoteUserID = annID), "ann's account from the partner")
            ann.Close()
        End Using
    End Sub
End Class
