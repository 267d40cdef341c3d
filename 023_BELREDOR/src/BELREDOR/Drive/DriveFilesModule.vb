' This plugin module ties drive-file handling into the host's lifecycle calls. The host Init
' stores the plugin host and ID. The path Init builds the temp folders, opens the repository,
' starts the file watcher and hooks IQ handling. Incoming elements go out through OnReceived to
' the shared events in DriveFilesEventHandlers and to Actions. Disabled and SignOff tear that work
' down through DisposeAll.
Imports BELREDOR.Drive.DriveFilesEventHandlers
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive
Public Class DriveFilesModule
	Implements IModule

#Region "Init"

	Public Sub Init(ByVal pluginHost As Plugin.IPluginHost, ByVal pluginID As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements Plugin.IModule.Init
		Try
			PLUGIN_HOST = pluginHost
			PLUGIN_ID = pluginID
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub Init(ByVal appDataPath As String, ByVal omDBPath As String, ByVal omLogDBPath As String, ByVal emojipath As String, ByVal savechatlog As Boolean, ByVal savelogclient As Boolean, ByVal tempAppdataPath As String, ByVal isEnableLogAndFileStorage As Boolean) Implements Plugin.IModule.Init
		Try
			' Both folders sit under appDataPath\Temp. Drive is only created, so its contents are
			' kept, but DriveTemp is deleted and then re-created, so it starts empty on each Init.
			APP_TEMP_PATH = IO.Path.Combine(appDataPath, "Temp")
            APP_TEMP_DRIVE_PATH = IO.Path.Combine(APP_TEMP_PATH, "Drive")
            Common.Func.CreateDir(APP_TEMP_DRIVE_PATH)
            APP_TEMP_DRIVE_TEMP_PATH = IO.Path.Combine(APP_TEMP_PATH, "DriveTemp")
            Common.Func.DeleteDir(APP_TEMP_DRIVE_TEMP_PATH)
            Common.Func.CreateDir(APP_TEMP_DRIVE_TEMP_PATH)
			OMDB = New BELREDOR.OMDB.OMRepository(omDBPath)
            DriveFileWatcher.Init()
            AddFileHandlers()
        Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

	''' <summary>
	''' This repeats the watcher and handler setup from Init. That is harmless for handlers because
	''' AddFileHandlers unhooks before it hooks.
	''' </summary>
	Public Sub Enabled(ByVal appDataPath As String, Optional ByVal arg1 As String = "", Optional ByVal arg2 As String = "") Implements IModule.Enabled
		Try
			IS_PLUGIN_ENABLED = True
            DriveFileWatcher.Init()
			ToDoTask.Init()
            AddFileHandlers()
        Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub Disabled() Implements IModule.Disabled
		Try
			DisposeAll()
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

    Public Sub DelayExecute() Implements IModule.DelayExecute

    End Sub

	Public Sub MoreDelayExecute() Implements IModule.MoreDelayExecute

	End Sub

    Public Sub LongDelayExecute() Implements IModule.LongDelayExecute
        Try
            ' Expired files are only cleaned up on the host's long-delay call.
            Actions.DeleteExpiredFiles()
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

	Public Sub OnReceived(ByVal msg As Packet.protocol.Element) Implements IModule.OnReceived
		Try
			' The check compares exact types, so subclasses of Message or IQ match neither branch,
			' and each TryCast that does run cannot return Nothing.
			Dim typeMsg = msg.GetType()
			If typeMsg = GetType(Message) Then
				' Subscribers to MessageReceived see the message before Actions.OnMessageReceived
				' handles it.
				RaiseMessageReceived(TryCast(msg, Message))
                Actions.OnMessageReceived(TryCast(msg, Message))
            ElseIf typeMsg = GetType(IQ) Then
				RaiseIQReceived(TryCast(msg, IQ))
			End If
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub SignIn() Implements IModule.SignIn

	End Sub

	Public Sub SignOff() Implements IModule.SignOff
		Try
			DisposeAll()
			' Unlike Disabled, this also drops the repository, and only the path Init assigns it
			' again.
			OMDB = Nothing
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

	Public Sub Disconnect() Implements IModule.Disconnect

	End Sub

	Public Function GetNotificationCount(ByVal key As String, ByVal arg As String, ByRef css As String) As Object Implements IModule.GetNotificationCount
		Return Nothing
	End Function

	Public Function GetOtherInfo() As PluginOtherInfo Implements IModule.GetOtherInfo
		Return Nothing
	End Function

	Public Function GetTabInfo(ByVal key As String, Optional ByVal includeUsers As Boolean = False) As PluginTabInfo Implements IModule.GetTabInfo
		Return Nothing
	End Function

	Public Sub Close() Implements IModule.Close

	End Sub

#End Region

    Private Sub DisposeAll()
        Try
			' The enabled flag is cleared before the watcher, tasks and handlers are torn down.
			IS_PLUGIN_ENABLED = False
            DriveFileWatcher.DisposeMe()
			ToDoTask.Dispose()
            ToDoIntervalTask.Dispose()
            RemoveFileHandlers()
		Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

#Region "FileHandlers"

	Private Sub AddFileHandlers()
		Try
            ' RemoveHandler does nothing for a delegate that isn't subscribed, so removing first
            ' leaves exactly one ProcessIQ subscription however many times this runs.
            RemoveFileHandlers()
            AddHandler IQReceived, AddressOf Actions.ProcessIQ
        Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

	Private Sub RemoveFileHandlers()
		Try
            RemoveHandler IQReceived, AddressOf Actions.ProcessIQ
        Catch ex As Exception
			Common.Func.LogData(ex)
		End Try
	End Sub

#End Region


End Class
End Namespace
