Imports BELREDOR.Plugin
Imports BELREDOR.Task.DB.SQLite

''' <summary>
''' Display module of the task plugin.
''' </summary>
Public Class ServiceModule
    Implements IDisplayModule

#Region "Public Functions - Implement IDisplayModule"
    ''' <summary>
    ''' This function will be called when plugin is loading for the first time.
    ''' </summary>
    ''' <param name="pluginHost">Host object to access OM functionality.</param>
    ''' <param name="pluginID">Loading plugin ID.</param>
    Public Sub Init(ByVal pluginHost As IPluginServiceHost, ByVal pluginID As String) Implements IDisplayModule.Init
        ' The host and ID globals are set before ModCommon.Init runs.
        Try
            PLUGIN_SERVICE_HOST = pluginHost
            PLUGIN_ID = pluginID
            ModCommon.Init()
        Catch ex As Exception
            DebugLog.Write(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This function will be called when plugin is unloading from memory, all required cleanups should be placed and called in this event.
    ''' </summary>
    Public Sub Reset() Implements IDisplayModule.Reset
    End Sub

    ''' <summary>
    ''' This method will be called to get plug-in details, returned record will be used to show plug-in details in the OM client.
    ''' </summary>
    ''' <returns>PluginDetails object having plugin details.</returns>
    Public Function GetDetails() As PluginDetails Implements IDisplayModule.GetDetails
        Dim oDetails As New PluginDetails()
        Dim otsettings As New OTSettings
        ' This read sits outside the Try, so a failure loading settings reaches the caller instead
        ' of being logged.
        Dim arrArgs As List(Of TaskSettingsArgs) = otsettings.GetSettingValues(New String() {"url", "tasktype", "usertype"})
        Dim isAllUsers As Boolean = True
        Try
            Dim oInfo As New OutputInformation
            oDetails.Name = oInfo.Title
            For Each settings As TaskSettingsArgs In arrArgs
                Select Case settings.type
                    Case "url"
                        oDetails.URL = settings.value
                    Case "tasktype"
                        oDetails.MoreDetails = settings.value
                    Case "usertype"
                        ' Only the value "S" restricts the users. A missing or other usertype
                        ' leaves the plugin granted to everyone.
                        If settings.value = "S" Then
                            isAllUsers = False
                        End If
                End Select
            Next
            ' URL and MoreDetails are never returned as Nothing. Missing settings become empty
            ' strings.
            If oDetails.URL Is Nothing Then oDetails.URL = String.Empty
            If oDetails.MoreDetails Is Nothing Then oDetails.MoreDetails = String.Empty

            If isAllUsers Then
                ' Granting to all users is sent as the single entry -1.
                oDetails.GrandUsers = New Long() {-1}
            Else
                Dim otobj As New OTUser
                oDetails.GrandUsers = otobj.GetUserList()
                ' New Long(0) {} has one element, 0, so an empty or missing user list becomes {0},
                ' not an empty array.
                If oDetails.GrandUsers Is Nothing OrElse oDetails.GrandUsers.Count = 0 Then oDetails.GrandUsers = New Long(0) {}
            End If
        Catch ex As Exception
            ' On an exception the partly filled details are still returned.
            DebugLog.Write(ex)
        End Try
        Return oDetails
    End Function
#End Region

End Class
