''' <summary>
''' Entry point the plugin host calls through Plugin.IModule. The two Init overloads fill shared
''' globals (PLUGIN_HOST, PLUGIN_ID, APP_TEMP_PATH, OTDB, IS_PERSIAN_CALENDAR) that LeaveActions and
''' HtmlHelper read, so those need both Init calls to have run first. OnReceived forwards Message
''' packets to LeaveEventHandlers, and SignOff clears OTDB; the remaining members have empty bodies.
''' </summary>
Public Class LeaveModule
    Implements Plugin.IModule

    Public Sub Init(ByVal pluginHost As Plugin.IPluginHost, ByVal pluginID As String, Optional arg1 As String = "", Optional arg2 As String = "") Implements Plugin.IModule.Init
        Try
            ' Stored in shared fields so the static helper classes can reach the host and ID
            ' without an instance of this module.
            PLUGIN_HOST = pluginHost
            PLUGIN_ID = pluginID
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String, ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean, tempAppdataPath As String, isEnableLogAndFileStorage As Boolean) Implements Plugin.IModule.Init
        Try
            ' This Temp folder is where EmbedImageToSourcePath saves images.
            APP_TEMP_PATH = IO.Path.Combine(appDataPath, "Temp")
            ' OTDB is handed to OpenDBConnection; LeaveActions reads settings and writes task
            ' status through it.
            Plugin.TaskActions.OpenDBConnection(appDataPath, OTDB)
            ' Reset to False first so a later Init under another culture clears it; only the exact
            ' name "fa-IR" sets it, not the neutral "fa".
            IS_PERSIAN_CALENDAR = False
            If System.Globalization.CultureInfo.CurrentCulture.Name = "fa-IR" Then IS_PERSIAN_CALENDAR = True

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub Enabled(ByVal appDataPath As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements Plugin.IModule.Enabled

    End Sub

    Public Sub Disabled() Implements Plugin.IModule.Disabled

    End Sub

    Public Sub DelayExecute() Implements Plugin.IModule.DelayExecute

    End Sub
    Public Sub LongDelayExecute() Implements Plugin.IModule.LongDelayExecute

    End Sub

    Public Sub MoreDelayExecute() Implements Plugin.IModule.MoreDelayExecute

    End Sub

    Public Sub OnReceived(ByVal msg As BELREDOR.Packet.protocol.Element) Implements Plugin.IModule.OnReceived
        Try
            ' The exact-type test forwards only Message packets, not subclasses of Message or IQ
            ' packets, so the TryCast cannot yield Nothing here.
            If msg.GetType Is GetType(Packet.protocol.client.Message) Then LeaveEventHandlers.RaiseMessageReceived(TryCast(msg, Packet.protocol.client.Message))
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SignIn() Implements Plugin.IModule.SignIn

    End Sub

    Public Sub SignOff() Implements Plugin.IModule.SignOff
        ' After sign-off, settings and status calls in LeaveActions get Nothing for OTDB until the
        ' database Init runs again.
        OTDB = Nothing
    End Sub

    Public Sub Disconnect() Implements Plugin.IModule.Disconnect

    End Sub

    ''' <summary>
    ''' These functions have empty bodies, so each returns Nothing to the host.
    ''' </summary>
    Public Function GetNotificationCount(ByVal key As String, ByVal arg As String, ByRef css As String) As Object Implements Plugin.IModule.GetNotificationCount

    End Function

    Public Function GetOtherInfo() As Plugin.PluginOtherInfo Implements Plugin.IModule.GetOtherInfo

    End Function

    Public Function GetTabInfo(ByVal key As String, Optional includeUsers As Boolean = False) As Plugin.PluginTabInfo Implements Plugin.IModule.GetTabInfo

    End Function

    Public Sub Close() Implements Plugin.IModule.Close

    End Sub

End Class
