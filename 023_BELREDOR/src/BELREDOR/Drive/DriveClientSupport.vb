' What the client side of 023 calls and no file of the first commit holds, written from its callers.
Imports System.IO
Imports BELREDOR.File

Namespace BELREDOR.Drive

''' <summary>The drive's pending work, kept by key until its answer arrives (Arg1/Arg2 as the callers read them).</summary>
Friend NotInheritable Class ToDoTask
    Private Shared ReadOnly _tasks As New Dictionary(Of String, TaskInfo)

    Public Shared Sub Init()
        Dispose()
    End Sub

    Public Shared Sub Add(key As String, arg1 As String, Optional arg2 As String = "", Optional callback As TodDoTimerDelegate = Nothing)
        SyncLock _tasks
            _tasks(key) = New TaskInfo With {.Arg1 = arg1, .Arg2 = arg2, .Callback = callback}
        End SyncLock
    End Sub

    Public Shared Function CheckTaskExists(key As String) As Boolean
        SyncLock _tasks
            Return key IsNot Nothing AndAlso _tasks.ContainsKey(key)
        End SyncLock
    End Function

    Public Shared Function GetTask(key As String) As TaskInfo
        SyncLock _tasks
            Dim t As TaskInfo = Nothing
            If key IsNot Nothing Then _tasks.TryGetValue(key, t)
            Return t
        End SyncLock
    End Function

    Public Shared Sub Remove(key As String)
        SyncLock _tasks
            If key IsNot Nothing Then _tasks.Remove(key)
        End SyncLock
    End Sub

    Public Shared Sub Dispose()
        SyncLock _tasks
            _tasks.Clear()
        End SyncLock
    End Sub
End Class

Friend NotInheritable Class TaskInfo
    Public Arg1 As String
    Public Arg2 As String
    Public Callback As TodDoTimerDelegate
End Class

''' <summary>Downloads a drive file asked for from outside the list (the OBO "open drive file" message) and opens it.</summary>
Public Class LightFileWorker
    Public Sub New(ft As FileTransfer)
        AddHandler ft.FileCompleted, AddressOf OnFileCompleted
    End Sub

    Private Sub OnFileCompleted(ft As FileTransfer)
        Try
            RemoveHandler ft.FileCompleted, AddressOf OnFileCompleted
            Process.Start(Actions.MoveDriveFile(ft.GetFullPath, ft.IsDriveTrashFile, ft.IsDriveVersionFile))
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class

''' <summary>Uploads a locally edited drive file (from the changed-files notification) as a new version.</summary>
Public Class NotificationFileWorker
    Private ReadOnly _notification As DriveFileNotification
    Private _toJid As Jid
    Private _fileKey As String
    Private _remoteServerID As Long

    Public Sub New(notification As DriveFileNotification)
        _notification = notification
    End Sub

    Public Sub UploadFile(toJid As Jid, path As String, fileKey As String, fileName As String, versionKey As String, remoteServerID As Long)
        _toJid = toJid
        _fileKey = fileKey
        _remoteServerID = remoteServerID
        Dim ft As New FileTransfer
        AddHandler ft.FileCompleted, AddressOf OnFileCompleted
        ft.Init(toJid, path, "", True, hashKey:=fileKey, pluginID:=PLUGIN_ID, isDriveFile:=True, isDriveModifyFile:=True, driveOrgFileName:=fileName, driveFileVersionKey:=versionKey, remoteServerID:=remoteServerID)
    End Sub

    Private Sub OnFileCompleted(ft As FileTransfer)
        Try
            RemoveHandler ft.FileCompleted, AddressOf OnFileCompleted
            Actions.RequestDriveFileVersionKey(_fileKey, _toJid, , , True, , _remoteServerID)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class

Partial Public Class DriveFilesList
    Private Sub AddHandlers()
        RemoveHandlers()
        AddHandler DriveFilesEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
        AddHandler DriveFilesEventHandlers.IQReceived, AddressOf OnThreadIQReceived
        AddHandler DriveFilesEventHandlers.UpdateModifiedFile, AddressOf OnThreadUpdateModifiedFile
        AddHandler DriveFilesEventHandlers.DownloadFileToLocal, AddressOf OnDownloadFileToLocal
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler DriveFilesEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
        RemoveHandler DriveFilesEventHandlers.IQReceived, AddressOf OnThreadIQReceived
        RemoveHandler DriveFilesEventHandlers.UpdateModifiedFile, AddressOf OnThreadUpdateModifiedFile
        RemoveHandler DriveFilesEventHandlers.DownloadFileToLocal, AddressOf OnDownloadFileToLocal
    End Sub

    ''' <summary>Saves a downloaded drive file where the user picks.</summary>
    Private Sub RequestDownloadFileToLocal(filePath As String)
        Actions.DownloadFileToLocal(filePath)
    End Sub
End Class

Partial Public Class DriveFileNotification
    Private Sub AddHandlers()
        RemoveHandlers()
        AddHandler DriveFilesEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
    End Sub

    Private Sub RemoveHandlers()
        RemoveHandler DriveFilesEventHandlers.MessageReceived, AddressOf OnThreadMessageReceived
    End Sub
End Class
End Namespace

Namespace BELREDOR.Drive
''' <summary>The kind of chat text the list hands to IPluginHost.OpenChatForm (chatType is a String there).</summary>
Public NotInheritable Class ChatType
    Public Const QUOTE As String = "QUOTE"
End Class
End Namespace
