''' <summary>
''' The client's main window: loads the plug-ins, signs in, then shows the signed-in user, a tab per plug-in with its
''' list form and notification count, the users of the company with their status, the program's settings and the
''' plug-in information. It drives the host's second timer and the
''' plug-ins' activation events.
''' </summary>
Public Class frmMain
    Inherits Form

    Private WithEvents _host As New PluginHost
    Private ReadOnly lblUser As New Label With {.Dock = DockStyle.Top, .Height = 24, .TextAlign = ContentAlignment.MiddleLeft}
    Private WithEvents tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private WithEvents lstUsers As New ListBox With {.Dock = DockStyle.Fill}
    Private ReadOnly tabUsers As New TabPage("Users")
    ''' <summary>The program's settings (My.Settings) and the plug-in information, opened by the plug-ins' ShowSettings and ShowPluginInformation.</summary>
    Private WithEvents grdSettings As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = My.Settings, .ToolbarVisible = False}
    Private ReadOnly tabSettings As New TabPage(Plugin.PluginNames.SETTINGS)
    Private ReadOnly lstInformation As New ListBox With {.Dock = DockStyle.Fill}
    Private ReadOnly tabInformation As New TabPage(Plugin.PluginNames.INFORMATION)
    Private WithEvents tmrToDo As New Timer With {.Interval = 1000}
    Private WithEvents btnSnip As New Button With {.Text = "Snip", .Dock = DockStyle.Right, .Width = 80}

    Public Sub New()
        Text = "BELREDOR"
        Size = New Size(800, 600)
        tabUsers.Controls.Add(lstUsers)
        tabSettings.Controls.Add(grdSettings)
        tabInformation.Controls.Add(lstInformation)
        Controls.Add(tabs)
        Controls.Add(lblUser)
        lblUser.Controls.Add(btnSnip)
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        _host.MainForm = Me
        _host.LoadPlugins(Application.StartupPath)
        Using dlg As New frmSignIn(_host)
            If dlg.ShowDialog() <> DialogResult.OK Then
                Close()
                Return
            End If
        End Using
        lblUser.Text = String.Format("Signed in as {0} to {1}", _host.CurrentUser.DisplayName, _host.Client.ServerIP)
        For Each p In _host.Plugins
            tabs.TabPages.Add(New TabPage(TabTitle(p)) With {.Tag = p})
        Next
        tabs.TabPages.Add(tabUsers)
        tabs.TabPages.Add(tabSettings)
        tabs.TabPages.Add(tabInformation)
        ShowUsers()
        tmrToDo.Start()
        If tabs.SelectedTab IsNot tabUsers Then tabs_SelectedIndexChanged(tabs, EventArgs.Empty)
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        tmrToDo.Stop()
        _host.SignOff()
    End Sub

    Private Shared Function TabTitle(p As PluginHost.LoadedPlugin) As String
        Return If(p.Notifications > 0, String.Format("{0} ({1})", p.Name, p.Notifications), p.Name)
    End Function

    Private Sub tabs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabs.SelectedIndexChanged
        Dim p = TryCast(tabs.SelectedTab?.Tag, PluginHost.LoadedPlugin)
        If p IsNot Nothing Then _host.OpenListForm(p.Name)
    End Sub

    Private Function TabOf(p As PluginHost.LoadedPlugin) As TabPage
        Return tabs.TabPages.Cast(Of TabPage)().FirstOrDefault(Function(t) t.Tag Is p)
    End Function

    Private Sub _host_ListFormShown(p As PluginHost.LoadedPlugin) Handles _host.ListFormShown
        Dim page = TabOf(p)
        If page Is Nothing Then Return
        If p.ListForm.Parent IsNot page Then
            p.ListForm.TopLevel = False
            p.ListForm.FormBorderStyle = FormBorderStyle.None
            p.ListForm.Dock = DockStyle.Fill
            page.Controls.Add(p.ListForm)
            p.ListForm.Show()
            ' A plug-in's own screen shows its title bar, as the calendar shows the leave screen.
            If TypeOf p.ListForm Is Plugin.frmBorder Then CType(p.ListForm, Plugin.frmBorder).ShowBorder(True, CType(p.ListForm, Plugin.frmBorder).lblTitle.Text)
        End If
        tabs.SelectedTab = page
    End Sub

    Private Sub _host_NotificationChanged(p As PluginHost.LoadedPlugin) Handles _host.NotificationChanged
        Dim page = TabOf(p)
        If page IsNot Nothing Then page.Text = TabTitle(p)
    End Sub

    Private Sub _host_UsersChanged() Handles _host.UsersChanged
        If IsHandleCreated Then BeginInvoke(New Action(AddressOf ShowUsers))
    End Sub

    Private Sub ShowUsers()
        lstUsers.DataSource = _host.GetUserList().Select(Function(u) String.Format("{0} ({1}) {2} {3}", u.DisplayName, u.Groupname, u.JKey?.Bare, u.UserStatus)).ToList()
    End Sub

    ''' <summary>A double-click on a user opens the chat with that user (the list shows the users in GetUserList's order).</summary>
    Private Sub lstUsers_DoubleClick(sender As Object, e As EventArgs) Handles lstUsers.DoubleClick
        If lstUsers.SelectedIndex >= 0 Then _host.OpenChatWindow(_host.GetUserList()(lstUsers.SelectedIndex).Key)
    End Sub

    Private Sub _host_UserListShown() Handles _host.UserListShown
        tabs.SelectedTab = tabUsers
    End Sub

    Private Sub _host_ScreenShown(name As String) Handles _host.ScreenShown
        lstInformation.DataSource = _host.GetPluginInformation()
        tabs.SelectedTab = If(name = Plugin.PluginNames.SETTINGS, tabSettings, tabInformation)
    End Sub

    Private Sub grdSettings_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles grdSettings.PropertyValueChanged
        My.Settings.Save()
    End Sub

    ''' <summary>The snip command: a region of the screen is captured and opened in 015's image editor, whose New snip
    ''' starts another capture.</summary>
    Private Sub btnSnip_Click(sender As Object, e As EventArgs) Handles btnSnip.Click
        StartSnip(Me, _host, String.Empty, Nothing)
    End Sub

    ''' <summary>Captures a region of owner's screen into 015's editor with the chat's key; the editor's Send hands the saved
    ''' image to send (where one is given), its New snip starts another capture.</summary>
    Friend Shared Sub StartSnip(owner As Form, host As PluginHost, chatKey As String, send As Action(Of String))
        Dim img = Snip.ScreenClipper.Snip(Screen.FromControl(owner))
        If img Is Nothing Then Return
        Dim editor As New Snip.ImageEditor(host, chatKey, owner.Name)
        AddHandler editor.NewScreenClipper, Sub(k) StartSnip(owner, host, k, send)
        If send IsNot Nothing Then AddHandler editor.SendImage, Sub(file, k, s) If s Then send(file)
        editor.LoadImage(img, IO.Path.Combine(PluginHost.AppDataPath, "Temp"))
        editor.Show()
    End Sub

    Private Sub tmrToDo_Tick(sender As Object, e As EventArgs) Handles tmrToDo.Tick
        _host.OnSecond()
    End Sub

    Private Sub frmMain_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Plugin.PluginServices.RaiseEvent_OnApplicationActivated()
    End Sub

    Private Sub frmMain_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        Plugin.PluginServices.RaiseEvent_OnApplicationDeactivated()
    End Sub
End Class
