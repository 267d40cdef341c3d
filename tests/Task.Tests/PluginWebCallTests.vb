Imports BELREDOR.Host
Imports BELREDOR.Plugin
Imports Xunit

''' <summary>
''' A plug-in's web call from the client program (030's host, signed in to the server program with its default
''' settings): the notes history request (020 ApiSyncServer, "{server}/ntapi/noteshistory") is answered by the
''' server's route.
''' </summary>
Public Class PluginWebCallTests
    Implements IClassFixture(Of ServerProcess)

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "webcall-" & Guid.NewGuid().ToString("N"))

    Public Sub New(server As ServerProcess)
        ServerProcess.CompanyUsersApart(server.Folder, "pat")
    End Sub

    ''' <summary>The client program in a domain of its own (the plug-in contract keeps its host in shared fields).</summary>
    Public Class WebClientProgram
        Inherits MarshalByRefObject

        ''' <summary>Signs in; returns the host's web address and whether the plug-in's call was answered.</summary>
        Public Function NotesHistoryAnswered(folder As String, name As String) As String
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
            Dim host As New PluginHost
            Dim err = host.SignIn("127.0.0.1", 14120, name, name & "-pw")
            If err IsNot Nothing Then Throw New InvalidOperationException(err)
            ' 020's EventHandlers (the server contract has one of that name too).
            Dim ev = GetType(ApiSyncServer).Assembly.GetType("BELREDOR.Plugin.EventHandlers").GetEvent("ReadNotesHistory")
            ev.AddEventHandler(Nothing, [Delegate].CreateDelegate(ev.EventHandlerType, Me, "OnReadNotesHistory"))
            Call New ApiSyncServer().GetNotesHistory(host, "BELREDOR.Notes", "", "no-such-message")
            host.SignOff()
            Return host.GetServerIpPort() & " " & (_answer IsNot Nothing)
        End Function

        Private _answer As NotesHistoryResponse

        Public Sub OnReadNotesHistory(answer As NotesHistoryResponse)
            _answer = answer
        End Sub
    End Class

    <Fact>
    Public Sub TheNotesHistoryCallIsAnsweredByTheServersRoute()
        Dim domain = AppDomain.CreateDomain("pat", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim c = CType(domain.CreateInstanceAndUnwrap(GetType(WebClientProgram).Assembly.FullName, GetType(WebClientProgram).FullName), WebClientProgram)
            Assert.Equal("http://127.0.0.1:14126 True", c.NotesHistoryAnswered(Path.Combine(_folder, "pat"), "pat"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub
End Class
