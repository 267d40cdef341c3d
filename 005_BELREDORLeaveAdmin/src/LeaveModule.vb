' Implements the plugin host's module contract for leave administration and fills the shared state
' the rest of the plugin reads. One Init overload stores the host and the plugin ID used in
' outgoing messages. The other sets the temp folder, opens the database connection and picks the
' calendar by culture. OnReceived forwards client.Message packets to LeaveEventHandlers, SignOff
' clears the database handle, and the remaining members are empty.
Imports BELREDOR.Common
Imports OM.Packet
Imports OM.Packet.protocol
Imports BELREDOR.Plugin
Imports BELREDOR.User

Public Class LeaveModule
    Implements IModule

    Public Sub Init(ByVal pluginHost As BELREDOR.Plugin.IPluginHost, ByVal pluginID As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements BELREDOR.Plugin.IModule.Init
        Try
            PLUGIN_HOST = pluginHost
            PLUGIN_ID = pluginID
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String, ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean, ByVal tempAppdataPath As String, ByVal isEnableLogAndFileStorage As Boolean) Implements BELREDOR.Plugin.IModule.Init

        Try

            ' HtmlHelper saves embedded images into this folder.
            APP_TEMP_PATH = IO.Path.Combine(appDataPath, "Temp")
            BELREDOR.Plugin.TaskActions.OpenDBConnection(appDataPath, OTDB)
            ' The flag is reset first, so a later Init under another culture clears it; only the
            ' exact culture name fa-IR sets it.
            IS_PERSIAN_CALENDAR = False
            If System.Globalization.CultureInfo.CurrentCulture.Name = "fa-IR" Then
                IS_PERSIAN_CALENDAR = True
            End If

        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try

    End Sub

    Public Sub Enabled(ByVal appDataPath As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements BELREDOR.Plugin.IModule.Enabled
    End Sub

    Public Sub Disabled() Implements BELREDOR.Plugin.IModule.Disabled
    End Sub

    Public Sub DelayExecute() Implements BELREDOR.Plugin.IModule.DelayExecute
    End Sub

    Public Sub LongDelayExecute() Implements BELREDOR.Plugin.IModule.LongDelayExecute
    End Sub

    Public Sub MoreDelayExecute() Implements BELREDOR.Plugin.IModule.MoreDelayExecute
    End Sub

    Sub OnReceived(ByVal msg As Element) Implements BELREDOR.Plugin.IModule.OnReceived
        Try
            ' The exact-type check forwards only client.Message itself, not derived types, and
            ' drops every other element, such as IQs.
            If (msg.GetType() Is GetType(client.Message)) Then
                LeaveEventHandlers.RaiseMessageReceived(TryCast(msg, client.Message))
            End If
        Catch ex As Exception
            BELREDOR.Common.Func.LogData(ex)
        End Try
    End Sub

    Public Sub SignIn() Implements BELREDOR.Plugin.IModule.SignIn
    End Sub

    Public Sub SignOff() Implements BELREDOR.Plugin.IModule.SignOff
        ' After sign-off, leave actions get no database handle until the database Init overload
        ' runs again.
        OTDB = Nothing
    End Sub

    Public Sub Disconnect() Implements BELREDOR.Plugin.IModule.Disconnect
    End Sub

    Public Function GetNotificationCount(ByVal key As String, ByVal arg As String, ByRef css As String) As Object Implements BELREDOR.Plugin.IModule.GetNotificationCount
    End Function

    Public Function GetOtherInfo() As BELREDOR.Plugin.PluginOtherInfo Implements BELREDOR.Plugin.IModule.GetOtherInfo
    End Function

    Public Function GetTabInfo(key As String, Optional ByVal includeUsers As Boolean = False) As BELREDOR.Plugin.PluginTabInfo Implements BELREDOR.Plugin.IModule.GetTabInfo
    End Function

    Public Sub Close() Implements BELREDOR.Plugin.IModule.Close
    End Sub
End Class
