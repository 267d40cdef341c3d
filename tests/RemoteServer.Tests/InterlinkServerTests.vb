Imports System.Reflection
Imports BELREDOR.RemoteServer.DB
Imports BELREDOR.RemoteServer.DB.SQLite
Imports Xunit

''' <summary>
''' 028 in the server program: the server loads it from its Plugins folder (027) and starts its chat module with
''' the server as its service host; the admin form's connection test signs in to that server as a remote server.
''' </summary>
Public Class InterlinkServerTests
    Private Const Name As String = "Branch A", Key As String = "key-a"

    ''' <summary>The plug-in's own name and key, kept in its store beside it in the server's Plugins folder.</summary>
    Private Shared Sub OwnSettings(folder As String)
        Dim own = BELREDOR.RemoteServer.DB.ModCommon.DDB
        BELREDOR.RemoteServer.DB.ModCommon.DDB = New RSDatabase(Path.Combine(folder, "Plugins", "OMRS.db3"))
        Try
            Dim s As New RSSettings
            s.AddSetting(RSSettingsType.IDENTIFICATION_NAME, Name)
            s.AddSetting(RSSettingsType.ACCESS_KEY, Key)
        Finally
            BELREDOR.RemoteServer.DB.ModCommon.DDB = own
        End Try
    End Sub

    ''' <summary>The form's "Test" (TestAccount) against the server, as an administrator runs it; returns the status it shows.</summary>
    Private Shared Function TestConnection(name As String, key As String) As String
        ' The plug-in's ID, as the server makes it from the assembly's name (024 GetPluginID).
        Call New RDModule().Init(New TestPluginHost, BELREDOR.ValvaTec.Func.Encrypt("BELREDOR.RemoteServer", "PLUGIN_ENCRYPTION_KEY"))
        Using f As New AddRemoteServer(0)
            f.Show()
            Application.DoEvents()
            Dim ctl = Function(n As String) CType(f.GetType().GetProperty(n, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Control)
            ctl("txtRSServerIP").Text = "127.0.0.1:14120"
            ctl("txtRSIdentificationName").Text = name
            ctl("txtRSAccessKey").Text = key
            f.GetType().GetMethod("TestAccount", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, Nothing)
            Dim until = Date.Now.AddSeconds(60)
            While ctl("lblStatus").Text = "Connecting..." AndAlso Date.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            Return ctl("lblStatus").Text
        End Using
    End Function

    <Fact>
    Public Sub TheServerLoadsThePlugin_AndItsConnectionTestSignsIn()
        Using server As New ServerProcess(AddressOf OwnSettings)
            Assert.Equal("Success", TestConnection(Name, Key))
            ' The server checks the key against the plug-in's own (CSActions.IsValidIdentificationName).
            Assert.Equal("Authentication Failed!", TestConnection(Name, "key-x"))
        End Using
    End Sub
End Class
