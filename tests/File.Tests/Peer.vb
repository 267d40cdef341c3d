Imports System.Threading
Imports BELREDOR.File
Imports BELREDOR.Packet
Imports BELREDOR.Packet.protocol

''' <summary>
''' One user of a transfer test, in an AppDomain of its own because 018 keeps its connection and
''' transfers in shared fields. It signs in to the test's server with 017's XMPPClient, hands it to 018
''' through Settings, and takes an offered file the way a chat window does.
''' </summary>
Public Class Peer
    Inherits MarshalByRefObject

    Private _client As Client.XMPPClient
    Private _transfer As FileTransfer
    Private ReadOnly _offered As New ManualResetEvent(False)
    Private ReadOnly _completed As New ManualResetEvent(False)
    Private ReadOnly _delivered As New ManualResetEvent(False)
    Private ReadOnly _seen As New List(Of String)

    Public Sub SignIn(serverPort As Integer, relayPort As Integer, jid As String, folder As String)
        _client = New Client.XMPPClient With {.ServerIPs = "127.0.0.1:" & serverPort}
        _client.Connect()
        _client.MyJid = New Jid(jid)
        _client.Authenticated = True
        _client.StreamerJID = New Jid("proxy.srv")
        _client.StreamHost = "127.0.0.1"
        _client.StreamPort = relayPort
        Join(folder)
    End Sub

    ''' <summary>Signs in to the LAN peer server (009) on 127.0.0.1 as a peer; its answers name the stream host.</summary>
    Public Function SignInToPeerServer(jid As String, name As String, folder As String) As Boolean
        _client = New Client.XMPPClient With {.ServerIPs = "127.0.0.1:15222", .IsPeerClient = True,
            .MyJid = New Jid(jid), .Username = name, .Displayname = name, .Groupname = "LAN"}
        Dim signedIn As New ManualResetEvent(False)
        AddHandler _client.OnLogin, Sub(s) signedIn.Set()
        _client.Connect()
        Join(folder)
        Return signedIn.WaitOne(15000)
    End Function

    ''' <summary>The stream host the server named (host:port), waiting up to 10 s for its answer.</summary>
    Public Function StreamHost() As String
        For i = 1 To 100
            If Not String.IsNullOrEmpty(_client.StreamHost) Then Exit For
            Thread.Sleep(100)
        Next
        Return _client.StreamHost & ":" & _client.StreamPort
    End Function

    Private Sub Join(folder As String)
        Dim s As New Settings(_client, Nothing, 0, folder, IO.Path.Combine(folder, "om.db"), IO.Path.Combine(folder, "omlog.db"), folder, New Version(2, 0, 70), folder)
        AddHandler _client.OnIq, Sub(sender, iq)
                                     If iq.Type = protocol.client.IqType.set AndAlso iq.SelectSingleElement(GetType(protocol.advanced.SI)) IsNot Nothing Then
                                         Watch(New FileTransfer).Init(iq, Nothing, Nothing, Nothing, Sub(f) Delivered("offline file", f), Sub(f) Delivered("profile", f), Nothing)
                                         _offered.Set()
                                     End If
                                 End Sub
    End Sub

    Private Function Watch(ft As FileTransfer) As FileTransfer
        _transfer = ft
        AddHandler ft.FileStatus, Sub(s) Note("status " & s)
        AddHandler ft.FileProgress, Sub(p) Note("progress " & p)
        AddHandler ft.FileCompleted, Sub(f) _completed.Set()
        Return ft
    End Function

    Private Sub Note(s As String)
        SyncLock _seen
            _seen.Add(s)
        End SyncLock
    End Sub

    ''' <summary>What a download delegate of FileTransfer.Init hands on: the kind and the file's path.</summary>
    Private Sub Delivered(kind As String, path As String)
        Note(kind & " " & path)
        _delivered.Set()
    End Sub

    Public Function WaitDelivered() As Boolean
        Return _delivered.WaitOne(20000)
    End Function

    Public Sub SendFile(toJid As String, path As String)
        Watch(New FileTransfer).Init(New Jid(toJid), path, "", False)
    End Sub

    Public Function WaitOffer() As Boolean
        Return _offered.WaitOne(15000)
    End Function

    Public Sub Accept()
        _transfer.Acceptfile()
    End Sub

    Public Sub Decline()
        _transfer.CancelReceivingFile()
    End Sub

    Public Function WaitCompleted() As Boolean
        Return _completed.WaitOne(20000)
    End Function

    ''' <summary>What the transfer ended as: path, failed, cancelled, timed out.</summary>
    Public Function Outcome() As String
        Return String.Join("|", _transfer.GetFullPath(), _transfer.Failed, _transfer.Cancelled, _transfer.TimeOut)
    End Function

    Public Function Events() As String()
        SyncLock _seen
            Return _seen.ToArray()
        End SyncLock
    End Function
End Class
