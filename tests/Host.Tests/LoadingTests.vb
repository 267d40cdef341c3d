Imports BELREDOR.Host
Imports Xunit

Namespace Global.BELREDOR.Report
    ''' <summary>Stand in, under the names 020's constants give, for the module and list of the report plug-in (not in the repo).</summary>
    Public Class ReportModule
        Inherits BELREDOR.Tests.RecordingModule
    End Class

    Public Class TempList
        Inherits Plugin.List
        Public ReadOnly Property HostSet As Plugin.IPluginHost
            Get
                Return _host
            End Get
        End Property
    End Class

    Public Class TempDetail
        Inherits Plugin.Details
    End Class
End Namespace

Public Class LoadingTests
    <Fact>
    Public Sub LoadsThePluginNamedByTheContractsConstantsAndOpensItsListWithTheHost()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        IO.File.Copy(GetType(LoadingTests).Assembly.Location, IO.Path.Combine(folder, "BELREDOR.Report.dll"))
        Dim host As New PluginHost
        host.LoadPlugins(folder)
        Dim p = Assert.Single(host.Plugins)
        Assert.Equal("BELREDOR.Report.ReportModule", p.Module.GetType().FullName)
        Assert.Equal({"Report"}, p.Names)
        Assert.Same(host, CType(p.Module, RecordingModule).Host)

        Dim shown As PluginHost.LoadedPlugin = Nothing
        AddHandler host.ListFormShown, Sub(x) shown = x
        host.ChangeReportListTab()
        Assert.Same(p, shown)
        Dim list = host.GetListForm()
        Assert.Equal("BELREDOR.Report.TempList", list.GetType().FullName)
        Assert.Same(host, CObj(list).HostSet)
    End Sub

    ''' <summary>A plug-in's detail window gets its plug-in's list form (for live updates) and leaves the host's list when closed.</summary>
    <Fact>
    Public Sub ADetailWindowGetsItsPluginsListAndIsDroppedWhenClosed()
        Dim host As New PluginHost
        Dim list As New BELREDOR.Report.TempList
        host.Plugins.Add(New PluginHost.LoadedPlugin With {.Names = {"Report"}, .Assembly = GetType(LoadingTests).Assembly, .ListForm = list})
        Dim d As New BELREDOR.Report.TempDetail With {.Key = "d1"}
        host.ShowDetailForm(d)
        Assert.Same(list, d._listForm)
        d.Close()
        host.SetDetailActiveWindow("d1")
        host.MoveToNextTab()
        list.Dispose()
    End Sub

    <Fact>
    Public Sub TheLeaveTabShowsTheLeavePluginsScreen()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELREDOR.Leave.Admin.dll"), IO.Path.Combine(folder, "BELREDOR.Leave.Admin.dll"))
        Dim host As New PluginHost
        host.LoadPlugins(folder)
        Dim p = Assert.Single(host.Plugins)
        Dim shown As PluginHost.LoadedPlugin = Nothing
        AddHandler host.ListFormShown, Sub(x) shown = x
        host.OpenListForm(Plugin.PluginNames.LEAVE_ADMIN)
        Assert.Same(p, shown)
        Assert.Equal("BELREDOR.Leave.Admin.LeaveManagement", p.ListForm.GetType().FullName)
        p.ListForm.Dispose()
    End Sub
End Class
