Imports System.Collections.Concurrent
Imports BELREDOR.Client
Imports BELREDOR.Packet.protocol.client
Imports Xunit

''' <summary>The server program's jobs beyond a plain chat: presence and the licence fallback (its own server, as ServerRunTests).</summary>
Public Class ServerJobsTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _users As ServerRunTests

    Public Sub New(server As ServerProcess)
        _users = New ServerRunTests(server)
    End Sub

    ''' <summary>Each test has its own company: the server lets a company without a key sign in 3 users at once.</summary>
    Private Function SignIn(name As String, company As String) As XMPPClient
        Return ServerRunTests.SignIn(_users.CompanyUser(name, company), name & "-pw")
    End Function

    <Fact>
    Public Sub ASignedInUserSeesTheOthersPresence()
        Dim presences As New BlockingCollection(Of Presence)
        Dim fay = SignIn("fay", "Pres")
        AddHandler fay.OnPresence, Sub(s, p) presences.Add(p)
        Dim gus = SignIn("gus", "Pres")
        Dim seen As Presence = Nothing
        Do
            Assert.True(presences.TryTake(seen, 30000), "fay saw no presence of gus")
        Loop Until seen.From IsNot Nothing AndAlso seen.From.Bare = gus.UserKey
        gus.Close()
        fay.Close()
    End Sub

    ''' <summary>
    ''' No licence key (ls.cfg names none): MainListener.CheckVersionLicense sets gIsExpired, so CompanyCollection.Add
    ''' gives the company the 3 default users and refuses the sign-in of a fourth.
    ''' </summary>
    <Fact>
    Public Sub WithoutAKeyAFourthUserOfACompanyIsRefused()
        Dim clients = {"hal", "ida", "jon"}.Select(Function(n) SignIn(n, "Tiny")).ToList()
        Dim refused = Assert.Throws(Of Xunit.Sdk.NullException)(Sub() SignIn("kim", "Tiny"))
        Assert.Contains("failure", refused.Message)
        clients.ForEach(Sub(c) c.Close())
    End Sub
End Class
