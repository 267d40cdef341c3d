' Exposes the desk to a plug-in host as a display module. Init keeps the host and plug-in ID in
' shared fields and initialises common state. GetDetails reloads configuration and then fills the
' name, server URL, granted user IDs, offline flag and a packed settings string built by
' GetMoreDetails. If any step throws, the exception is logged and the fields set so far are
' returned.
Imports BELREDOR.Plugin
Imports BELREDOR.Desk.DB.SQLite
Imports System.Text
Imports BELREDOR.Desk.DB
Public Class DisplayModule
    Implements IDisplayModule

    Public Sub Init(pluginHost As Plugin.IPluginServiceHost, pluginID As String) Implements Plugin.IDisplayModule.Init
        PLUGIN_SERVICE_HOST = pluginHost
        PLUGIN_ID = pluginID
        ModCommon.Init()
    End Sub


    Public Sub Reset() Implements Plugin.IDisplayModule.Reset

    End Sub

    Public Function GetDetails() As Plugin.PluginDetails Implements Plugin.IDisplayModule.GetDetails
        Dim pluginDetail As New PluginDetails
        Try
            ' Reloading first means every option read below reflects the current configuration
            ' rather than earlier values.
            Call BELREDOR.Desk.ConfigOpt.Reload()
            Dim pathName As String = New DeskInformation().Title

            pluginDetail.Name = pathName

            Dim servUrl As String = BELREDOR.Desk.ConfigOpt.GetOption("Server", "support.example:8088")
            ' When ServerPort yields nothing for the address, the common SERVER_PORT is appended
            ' as host:port.
            If String.IsNullOrEmpty(BELREDOR.Desk.ModCommon.ServerPort(servUrl)) Then
                servUrl = String.Format("{0}:{1}", servUrl, BELREDOR.Desk.ModCommon.SERVER_PORT)
            End If
            pluginDetail.URL = servUrl
            If Not String.IsNullOrEmpty(pluginDetail.URL) Then pluginDetail.NotificationCountURL = String.Empty

            Dim du As New DeskUser
            ' Each row of the desk user list contributes its om_user_id converted to Long.
            Dim usr As Long() = du.GetUserList().AsEnumerable().Select(Function(r) CLng(r("om_user_id"))).ToArray()
            ' With no desk account nobody is granted the plug-in: {0} (as the task plug-in), since an empty list means all users.
            If usr.Length = 0 Then usr = New Long(0) {}
            pluginDetail.GrandUsers = usr
            pluginDetail.IsOnPremises = False
            Dim ds As New DeskSettings
            pluginDetail.IsAppearOffline = ds.GetSettingValue("appear_offline", False)
            pluginDetail.MoreDetails = GetMoreDetails()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try

        Return pluginDetail

    End Function

    Private Function GetMoreDetails() As String
        Try
            Dim ds As New DeskSettings
            Dim str As New StringBuilder
            ' Seven values are joined by "||" in a fixed order, so this order sets each field's
            ' position. The last value is the internal_ticket setting as a bit, with no trailing
            ' separator.
            str.AppendFormat("{0}||", ConfigOpt.GetOption("WebPort", 443))
            str.AppendFormat("{0}||", ConfigOpt.GetOption("WebServerURL", "https://support.example"))
            str.AppendFormat("{0}||", ConfigOpt.GetOption("EmailFileUploadURL", "/upload/replyattachment/"))
            str.AppendFormat("{0}||", ConfigOpt.GetOption("ChatFileUploadURL", "/upload/ticketattachment/"))
            str.AppendFormat("{0}||", ConfigOpt.GetOption("CannedResponseURL", "/cannedTicket/attachment/"))
            str.AppendFormat("{0}||", ConfigOpt.GetOption("AppToken", String.Empty))
            str.AppendFormat("{0}", CBit(ds.GetSettingValue("internal_ticket", False)))

            Return str.ToString()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Function
End Class
