Imports System.IO
Imports BELREDOR.Common
Imports BELREDOR.Plugin

Namespace BELREDOR.Drive
''' <summary>
''' Every member is Shared, so the process has at most one watcher, one pending-creation list, one
''' purge timer and one notification dialog. Init tears all of them down and builds them again.
''' </summary>
Public Class DriveFileWatcher
    ''' <summary>
    ''' Stays Nothing when the temp drive path is empty or the plugin is disabled. In that case no
    ''' file events are ever raised.
    ''' </summary>
    Private Shared _watcher As System.IO.FileSystemWatcher
    ''' <summary>
    ''' Holds a value only while the modal dialog is open. Files reported in the meantime are added
    ''' to that same form instead of opening a second one.
    ''' </summary>
    Private Shared _notificationFrm As DriveFileNotification
    ''' <summary>
    ''' Names seen by OnCreated, each with its creation time. OnChanged uses them to ignore writes
    ''' that come within 5 seconds of creation. The list is Nothing between DisposeMe and the next
    ''' InitFileCollection.
    ''' </summary>
    Private Shared _downloadFilesList As List(Of DownloadFileDetails)
    ''' <summary>
    ''' Purge timer, running only while the list has entries.
    ''' </summary>
    Private Shared _timer As System.Timers.Timer
    ''' <summary>
    ''' Guards _downloadFilesList and the timer start and stop done while it is changed. The watcher
    ''' and System.Timers.Timer events can arrive on different threads.
    ''' </summary>
    Private Shared ReadOnly _filesListLock As New Object

    Public Shared Sub Init()
        Try
            ' Disposing first lets Init be called again without leaving an old watcher running or
            ' attaching handlers twice. The list is created before watching starts because
            ' OnCreated writes to it.
            DisposeMe()
            InitFileCollection()
            WatchFolder()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub WatchFolder()
        Try
            ' With no path or a disabled plugin, neither the watcher nor the plugin callback
            ' handler is attached.
            If String.IsNullOrEmpty(APP_TEMP_DRIVE_PATH) OrElse Not IS_PLUGIN_ENABLED Then
                Exit Sub
            End If
            ' The plugin callback handler is attached before events can be raised, so the first
            ' change already has a receiver for its notification.
            AddHandlers()
            _watcher = New System.IO.FileSystemWatcher(APP_TEMP_DRIVE_PATH)
            ' Only size and file-name changes are reported. A change that alters neither raises no
            ' event.
            _watcher.NotifyFilter = (IO.NotifyFilters.Size Or IO.NotifyFilters.FileName)
            AddHandler _watcher.Changed, AddressOf OnChanged
            AddHandler _watcher.Renamed, AddressOf OnRenamed
            AddHandler _watcher.Created, AddressOf OnCreated
            AddHandler _watcher.Error, AddressOf OnError
            _watcher.Filter = "*.*"
            _watcher.IncludeSubdirectories = True
            _watcher.EnableRaisingEvents = True
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub OnChanged(ByVal sender As Object, ByVal e As IO.FileSystemEventArgs)
        Try
            ' The extension is lower-cased before the test, so both "a.tmp" and "a.TMP" are
            ' skipped.
            If Path.GetExtension(e.Name).ToLower = ".tmp" Then
                Exit Sub
            End If
            ' Renamed events reach this point through OnRenamed. Created events never do.
            Select Case e.ChangeType
                Case IO.WatcherChangeTypes.Renamed, IO.WatcherChangeTypes.Changed

                    ' An unknown name gives the default Date, whose year is 1, so the age test is
                    ' skipped and the event is handled. For example, a file created at 10:00:00
                    ' and changed at 10:00:04 gives a diff of 4 and is ignored, while a change at
                    ' 10:00:06 goes through.
                    Dim createdTime As Date = GetCreatedTimeFromCollection(e.Name)
                    If createdTime.Year > 1900 Then
                        Dim diff As Long = DateDiff(DateInterval.Second, createdTime, Now)
                        If diff <= 5 Then Exit Sub
                    End If

                    Dim fileKey As String = ConvertToFileKeyFromFileName(e.Name)
                    Dim driveFile As OMDB.DTO.DriveFiles = OMDB.GetDriveFileByFileKeyOnly(fileKey)
                    Dim isValidFile As Boolean = True
                    ' Files with no local drive record are ignored without touching their version
                    ' key.
                    If driveFile Is Nothing Then Exit Sub

                    'check file name is changed.
                    If driveFile.FileName <> ConvertToFileNameOnly(e.Name) Then isValidFile = False

                    If isValidFile Then
                        'check user have a permission on this file. if not then skip this.
                        Dim userInfo As User.UserInfo = User.UserServices.GetCurrentUser
                        Dim userId As Long = userInfo.UserId
                        Dim userName As String = userInfo.Name

                        ' The owner decides which check runs. A record with UserID > 0 belongs to
                        ' a user. Otherwise a non-empty RoomKey sends it to the room check. A
                        ' record with neither stays valid.
                        If driveFile.UserID > 0 Then
                            ' The current user is treated as the creator when CreatedBy matches
                            ' userId, in which case CreatedByName must be empty. Otherwise
                            ' CreatedByName must match the user name. A non-creator is rejected
                            ' only when Role is empty or "R". For example, CreatedBy=7, an empty
                            ' name, a current user of 9 and Role "R" makes the file invalid.
                            If (((driveFile.CreatedBy > 0 AndAlso String.IsNullOrEmpty(driveFile.CreatedByName) AndAlso driveFile.CreatedBy <> userId) OrElse (Not String.IsNullOrEmpty(driveFile.CreatedByName) AndAlso driveFile.CreatedByName <> userName))) AndAlso (String.IsNullOrEmpty(driveFile.Role) OrElse driveFile.Role = "R") Then
                                isValidFile = False
                            End If
                        Else
                            If Not String.IsNullOrEmpty(driveFile.RoomKey) AndAlso Not CheckHavePermission(userId, userName, driveFile) Then
                                isValidFile = False
                            End If
                        End If
                    End If

                    ' Renamed or unpermitted edits stop here after the version-key update and
                    ' never reach the plugin.
                    If Not isValidFile Then
                        'send to update version key of this file.
                        Actions.UpdateVersionKey(fileKey)
                        Exit Sub
                    End If

                    ' Removing before adding keeps a single entry per name. ShowNotificationForm
                    ' looks for that entry when the plugin calls back.
                    ToDoTask.Remove(e.Name)
                    ToDoTask.Add(e.Name, e.Name)
                    ' The notification comes only through the OnPluginBeignInvokeCallBack event
                    ' that AddHandlers attached.
                    PLUGIN_HOST.PluginBeignInvoke(e.FullPath)

            End Select
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub OnRenamed(ByVal sender As Object, ByVal e As IO.FileSystemEventArgs)
        Try
            OnChanged(sender, e)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creation only records the time and never invokes the plugin. This is what lets writes right
    ''' after creation be ignored.
    ''' </summary>
    Private Shared Sub OnCreated(ByVal sender As Object, ByVal e As IO.FileSystemEventArgs)
        Try
            AddFileToCollection(e.Name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub OnError(ByVal sender As Object, ByVal e As IO.ErrorEventArgs)
    End Sub

    ''' <summary>
    ''' Walks the InnerException chain recursively and stops at Nothing.
    ''' </summary>
    Private Shared Sub PrintException(ByVal ex As Exception)
        If ex IsNot Nothing Then
            Console.WriteLine([String].Format("Message: {0}", ex.Message))
            Console.WriteLine("Stacktrace:")
            Console.WriteLine(ex.StackTrace)
            Console.WriteLine()
            PrintException(ex.InnerException)
        End If
    End Sub

    ''' <summary>
    ''' Each step checks for Nothing, so this also runs when Init never started a watcher.
    ''' RemoveHandlers runs either way.
    ''' </summary>
    Public Shared Sub DisposeMe()
        Try
            ClearFilesCollection()
            If _watcher IsNot Nothing Then
                RemoveHandler _watcher.Changed, AddressOf OnChanged
                RemoveHandler _watcher.Created, AddressOf OnCreated
                RemoveHandler _watcher.Renamed, AddressOf OnRenamed
                RemoveHandler _watcher.Error, AddressOf OnError
                _watcher.Dispose()
                _watcher = Nothing
            End If
            RemoveHandlers()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub AddHandlers()
        Try
            ' Removing first means repeated calls leave exactly one subscription. In VB, removing
            ' a handler that was never attached does nothing.
            RemoveHandlers()
            AddHandler Plugin.PluginServices.OnPluginBeignInvokeCallBack, AddressOf ShowNotificationForm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub RemoveHandlers()
        Try
            RemoveHandler Plugin.PluginServices.OnPluginBeignInvokeCallBack, AddressOf ShowNotificationForm
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub ShowNotificationForm(filePath As String)
        Try
            Dim mainForm As Form
            'also check if file push in collection for download or other purpose
            Dim fileOnly As String = Path.GetFileName(filePath)
            ' Only the file-name part of the path is compared with the task names.
            If ToDoTask.CheckTaskExists(fileOnly) = False Then Exit Sub

            'this file is valid for our application
            'so we have to remove it from worker 
            'because we are going to monitor it.
            ToDoTask.Remove(fileOnly)

            ' The first file opens the dialog. While it is open, later files are appended to it,
            ' the form is restored if minimized, and the method returns.
            If _notificationFrm Is Nothing Then
                _notificationFrm = New DriveFileNotification(filePath)
            Else
                If _notificationFrm.WindowState = FormWindowState.Minimized Then
                    _notificationFrm.WindowState = FormWindowState.Normal
                End If
                _notificationFrm.AddModifiedFile(filePath)
                _notificationFrm.BringToFront()
                Exit Sub
            End If

            mainForm = PLUGIN_HOST.GetMainForm
            PLUGIN_HOST.ShowMainForm(True)
            ' ShowDialog blocks the calling thread until the form closes. Only then is the form
            ' disposed and the field cleared, so the next file opens a new dialog.
            _notificationFrm.ShowDialog(mainForm)
            _notificationFrm.Dispose()
            _notificationFrm = Nothing

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True without consulting Actions when the room is not admin-only and the current user
    ''' created the file. Otherwise it defers to Actions.CheckHavePermission. A room lookup that
    ''' returns Nothing counts as not admin-only. An exception leaves the default False, which makes
    ''' OnChanged reject the edit.
    ''' </summary>
    Private Shared Function CheckHavePermission(ByVal curUserID As Int64, curUserName As String, ByVal dFile As OMDB.DTO.DriveFiles) As Boolean
        Try
            Dim room As User.ChatRoomInfo = User.UserServices.GetChatRoom(dFile.RoomKey)
            Dim isAdminOnly As Boolean
            If room IsNot Nothing Then isAdminOnly = room.AdminOnlyChat

            ' Creator matching uses the same id-or-name rule as the user-file branch in OnChanged.
            If isAdminOnly OrElse (dFile.CreatedBy > 0 AndAlso String.IsNullOrEmpty(dFile.CreatedByName) AndAlso dFile.CreatedBy <> curUserID) OrElse (Not String.IsNullOrEmpty(dFile.CreatedByName) AndAlso dFile.CreatedByName <> curUserName) Then
                Return Actions.CheckHavePermission(dFile.RoomKey, dFile.Role, False)
            Else
                Return True
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

#Region "Download files collection"
    Public Class DownloadFileDetails
        Public FileName As String
        Public CreatedTime As DateTime
    End Class

    Private Shared Sub InitFileCollection()
        Try
            _downloadFilesList = New List(Of DownloadFileDetails)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removing any earlier entry keeps one entry per name with the latest time. The timer is
    ''' started if it is not already running.
    ''' </summary>
    Private Shared Sub AddFileToCollection(ByVal fileName As String)
        Try
            SyncLock _filesListLock
                RemoveFileToCollection(fileName)
                _downloadFilesList.Add(New DownloadFileDetails With {.FileName = fileName, .CreatedTime = Now})
                DailyTimerStart()
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub RemoveFileToCollection(ByVal fileName As String)
        Try
            ' Called only from AddFileToCollection, inside the lock.
            _downloadFilesList.RemoveAll(Function(f) f.FileName = fileName)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub RemoveOldFiles()
        Try
            ' The cutoff is 5 minutes, and purges run every 5 minutes, so an entry lives between 5
            ' and 10 minutes. For example, with ticks at 10:05 and 10:10, an entry from 10:00:30
            ' survives the 10:05 purge (cutoff 10:00) and goes at 10:10 (cutoff 10:05).
            Dim time As Date = DateAdd(DateInterval.Minute, -5, Now)
            SyncLock _filesListLock
                _downloadFilesList.RemoveAll(Function(f) f.CreatedTime < time)
                ' An empty list stops the timer. The next OnCreated starts a new one.
                If _downloadFilesList.Count = 0 Then
                    DailyTimerStop()
                End If
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Function GetCreatedTimeFromCollection(ByVal fileName As String) As Date
        Try
            SyncLock _filesListLock
                ' A missing name, or a list that is Nothing (the exception is logged), yields the
                ' default Date. OnChanged then handles the event normally.
                Return (From f In _downloadFilesList Where f.FileName = fileName Select f.CreatedTime).FirstOrDefault
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Private Shared Sub ClearFilesCollection()
        Try
            SyncLock _filesListLock
                If Not _downloadFilesList Is Nothing Then
                    _downloadFilesList.Clear()
                    ' Until InitFileCollection runs again, adds to the list throw and are logged.
                    _downloadFilesList = Nothing
                End If
                DailyTimerStop()
            End SyncLock
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

#Region "Timer"
    Private Shared Sub DailyTimerStart()
        Try
            ' Only one timer exists at a time.
            If _timer IsNot Nothing Then
                Exit Sub
            End If
            _timer = New System.Timers.Timer
            _timer.Enabled = True
            _timer.AutoReset = True
            ' 300000 ms is 5 minutes.
            _timer.Interval = 300000
            AddHandler _timer.Elapsed, AddressOf DailyTimerElapsed
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a pool thread, which is why RemoveOldFiles takes the
    ''' lock.
    ''' </summary>
    Private Shared Sub DailyTimerElapsed()
        Try
            RemoveOldFiles()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called both under the lock from RemoveOldFiles and from ClearFilesCollection. The stopped
    ''' timer is dropped and no longer raises Elapsed.
    ''' </summary>
    Public Shared Sub DailyTimerStop()
        Try
            If _timer Is Nothing Then
                Exit Sub
            End If
            _timer.Stop()
            _timer.Enabled = False
            _timer = Nothing
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
#End Region

End Class
End Namespace
