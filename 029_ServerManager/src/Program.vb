Imports BELREDOR.CALTANIA
Imports BELREDOR.Plugin
Imports BELREDOR.PluginService

''' <summary>What the dialog takes from the server's administration: its database and company.</summary>
Public Module Program
    Public gLS As LSDb
    Public COMPANY_ID As Long

    ''' <summary>Opens the client-settings dialog on the server's database (ls.cfg in the working folder, as the server reads it);
    ''' with "plugins", the server's plug-ins (RunPlugins).</summary>
    Public Sub Main(args As String())
        ConfigOpt.Initialize(IO.Path.Combine(Environment.CurrentDirectory, "ls.cfg"))
        Data.Entity.Database.SetInitializer(Of Entity.ServerDbContext)(New Provider.SQLiteCreateTablesIfNotExist(Of Entity.ServerDbContext))
        gLS = New LSDb(LSDb.SQLiteConnectionString(Config.GetSQLitePath()))
        COMPANY_ID = gLS.GetFirstCompanyID()
        If args.Length > 0 AndAlso args(0) = "plugins" Then
            RunPlugins(args)
            Return
        End If
        Dim frm As New frmClientSettings
        frm.LoadData()
        Application.Run(frm)
    End Sub

    ''' <summary>
    ''' "plugins" lists the server's plug-ins as 027 finds them in its Plugins folder, each with the actions its classes
    ''' implement; "plugins TITLE ACTION" runs one: settings opens its configuration class (with a stored server's id, the
    ''' interlink's for that server), enable and disable call its
    ''' IPluginAction (else IDownloadModule), download its IDownloadModule, which runs to Completed. The plug-in's module
    ''' gets the server's host (024) on the server's database, which stamps a change (UpdatePluginToAll) for the running
    ''' server; a disabled plug-in is kept so there (under its plug-in ID), for the server's next plug-in list.
    ''' </summary>
    Private Sub RunPlugins(args As String())
        ServerPluginHost.Open(gLS)
        For Each p In PluginServices.ReadPlugins(IO.Path.Combine(Environment.CurrentDirectory, "Plugins"))
            Dim info = TryCast(PluginServices.CreateInstance(p.AssemblyPath, p.IInformationClassName), IPluginInformation)
            If info Is Nothing OrElse (args.Length > 2 AndAlso info.Title <> args(1)) Then Continue For
            Dim types = Reflection.Assembly.LoadFrom(p.AssemblyPath).GetTypes()
            Dim action = types.FirstOrDefault(Function(t) GetType(IPluginAction).IsAssignableFrom(t))
            Dim download = types.FirstOrDefault(Function(t) GetType(IDownloadModule).IsAssignableFrom(t))
            If args.Length < 3 Then
                Console.WriteLine("{0}:{1}{2}{3}", info.Title, If(p.ConfigurationClassName Is Nothing, "", " settings"),
                                  If(action Is Nothing AndAlso download Is Nothing, "", " enable disable"), If(download Is Nothing, "", " download"))
                Continue For
            End If
            Dim pluginID = PluginAction.GetPluginID(IO.Path.GetFileNameWithoutExtension(p.AssemblyPath))
            If p.IModuleClassName IsNot Nothing Then PluginAction.AddModule(p.AssemblyPath, PluginServices.CreateInstance(p.AssemblyPath, p.IModuleClassName), Nothing)
            If args(2) = "settings" Then
                ' A further argument names what the configuration opens (the interlink: a stored server's id).
                Application.Run(CType(If(args.Length > 3, Activator.CreateInstance(types.First(Function(t) t.FullName = p.ConfigurationClassName), CLng(args(3))),
                                         PluginServices.CreateInstance(p.AssemblyPath, p.ConfigurationClassName)), Form))
                Return
            End If
            If args(2) <> "download" Then gLS.SaveSettings(COMPANY_ID, String.Empty, If(args(2) = "disable", "D", "E"), pluginID, String.Empty)
            Dim o = Activator.CreateInstance(If(args(2) = "download" OrElse action Is Nothing, download, action))
            Dim done As New Threading.ManualResetEvent(Not TypeOf o Is IDownloadModule)
            If TypeOf o Is IDownloadModule Then
                AddHandler CType(o, IDownloadModule).StatusChange, Sub(text) Console.WriteLine(text)
                AddHandler CType(o, IDownloadModule).ErrorMessage, Sub(text) Console.WriteLine(text)
                AddHandler CType(o, IDownloadModule).Completed, Sub() done.Set()
            End If
            CallByName(o, If(args(2) = "download", "Download", If(args(2) = "enable", "EnablePlugin", "DisablePlugin")), CallType.Method)
            done.WaitOne()
            Console.WriteLine("{0}: {1} done", info.Title, args(2))
        Next
    End Sub
End Module

''' <summary>The server's web API cache of client settings.</summary>
Public NotInheritable Class WebAPIClient
    ''' <summary>Drops the company's cached client settings (024 CatchFile), so the server reads the saved ones from gLS.</summary>
    Public Shared Sub DeleteClientSettings()
        Dim f As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Output Messenger Tools", CStr(COMPANY_ID), "clientsettings")
        If IO.File.Exists(f) Then IO.File.Delete(f)
    End Sub
End Class

''' <summary>Voice chat advanced settings ("Advanced Settings" link); its controls are not in the repo.</summary>
Public Class frmSoundSettings
    Inherits Form
End Class

''' <summary>Declared by the dialog (_HideOfflineUsers), used by nothing.</summary>
Public Class HideOfflineUsers
End Class
