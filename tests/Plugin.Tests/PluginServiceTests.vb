Imports System.IO
Imports BELREDOR.PluginService
Imports Xunit

Public Class PluginServiceTests
    Private Shared Function NewFolder() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "belredor-plugins-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Copies this test assembly (which holds SamplePlugin) into a sub-folder, as a server's Plugins folder holds it.</summary>
    Private Shared Function FolderWithSamplePlugin() As String
        Dim dir As String = NewFolder()
        Dim sub1 As String = Directory.CreateDirectory(Path.Combine(dir, "Sample")).FullName
        Dim asm As String = GetType(SamplePlugin.SampleModule).Assembly.Location
        File.Copy(asm, Path.Combine(sub1, Path.GetFileName(asm)))
        Return dir
    End Function

    <Fact>
    Public Sub ReadPlugins_FindsEachRoleOfAPluginInASubFolder()
        Dim found = PluginServices.ReadPlugins(FolderWithSamplePlugin())

        Assert.Single(found)
        Dim p As PluginPathInfo = found(0)
        Assert.Equal("BELREDOR.Plugin.Tests.dll", Path.GetFileName(p.AssemblyPath))
        Assert.Equal(GetType(SamplePlugin.SampleInformation).FullName, p.IInformationClassName)
        Assert.Equal(GetType(SamplePlugin.SampleModule).FullName, p.IModuleClassName)
        Assert.Equal(GetType(SamplePlugin.SampleChatModule).FullName, p.IChatModuleClassName)
        Assert.Equal(GetType(SamplePlugin.SampleConfig).FullName, p.ConfigurationClassName)
    End Sub

    <Fact>
    Public Sub ReadPlugins_SkipsDllsWithoutPlugins()
        Dim dir As String = NewFolder()
        ' A .NET assembly with no plug-in class, and a file that is no assembly.
        File.Copy(GetType(Newtonsoft.Json.JsonConvert).Assembly.Location, Path.Combine(dir, "Newtonsoft.Json.dll"))
        File.WriteAllText(Path.Combine(dir, "broken.dll"), "not an assembly")

        Assert.Empty(PluginServices.ReadPlugins(dir))
    End Sub

    <Fact>
    Public Sub ReadPlugins_MissingFolderThrows()
        Assert.Throws(Of DirectoryNotFoundException)(Sub() PluginServices.ReadPlugins(Path.Combine(NewFolder(), "none")))
    End Sub

    <Fact>
    Public Sub CreateInstance_MakesTheFoundClassesAndBindsTheMessageHandler()
        Dim p As PluginPathInfo = PluginServices.ReadPlugins(FolderWithSamplePlugin())(0)

        Assert.IsAssignableFrom(Of BELREDOR.Plugin.IModule)(PluginServices.CreateInstance(p.AssemblyPath, p.IModuleClassName))
        Assert.Null(PluginServices.CreateInstance(p.AssemblyPath, p.IInformationClassName & "X"))

        Dim chat = PluginServices.CreateInstance(p.AssemblyPath, p.IChatModuleClassName)
        Dim handler As ReceivedMessageDelegate = PluginServices.GetMethod(chat, "OnReceived")
        handler("p1", "g1", 2, 3, 4, Nothing)
        Assert.Equal("p1|g1|2|3|4", SamplePlugin.SampleChatModule.LastReceived)
        Assert.Null(PluginServices.GetMethod(chat, "OnText"))
    End Sub
End Class
