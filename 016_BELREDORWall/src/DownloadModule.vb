Imports BELREDOR.Plugin

Partial Public Class DownloadModule

    Public Event ErrorMessage(ByVal err As String) Implements IDownloadModule.ErrorMessage
    Public Event SetMaxProgressValue(ByVal val As Short) Implements IDownloadModule.SetMaxProgressValue
    Public Event SetMinProgressValue(ByVal val As Short) Implements IDownloadModule.SetMinProgressValue
    Public Event SetProgressValue(ByVal val As Short) Implements IDownloadModule.SetProgressValue
    Public Event StatusChange(ByVal text As String) Implements IDownloadModule.StatusChange
    Public Event Completed() Implements IDownloadModule.Completed

#Region "New System"

    Private Sub RaiseStatusChange(text As String)
        RaiseEvent StatusChange(text)
    End Sub

    Private Sub RaiseErrorMessage(err As String)
        RaiseEvent ErrorMessage(err)
    End Sub

    Private Sub RaiseMaxProgressValue(val As Short)
        RaiseEvent SetMaxProgressValue(val)
    End Sub

    Private Sub RaiseMinProgressValue(val As Short)
        RaiseEvent SetMinProgressValue(val)
    End Sub

    ''' <summary>
    ''' Increments before raising, so after a reset to 0 the first step reports 1.
    ''' </summary>
    Private Sub RaiseProgressValue()
        _progressValue += 1

        RaiseEvent SetProgressValue(_progressValue)
    End Sub

    Private Sub RaiseCompleted()
        RaiseEvent Completed()
    End Sub

    ''' <summary>
    ''' Storing the current wall URL turns NeedApache on and makes ThreadEnablePlugin skip the full
    ''' setup next time. The "D" service type is filled in only when none is stored, so an existing
    ''' choice is kept.
    ''' </summary>
    Private Function SetWallUrl() As String
        ConfigOpt.Reload()

        Dim url As String = ModCommon.GetWallUrl

        ConfigOpt.SetOption("URL", url)

        If String.IsNullOrEmpty(ConfigOpt.GetOption("MySQLServiceType", "")) Then
            ConfigOpt.SetOption("MySQLServiceType", "D")
        End If

        ConfigOpt.Store()
        Return url
    End Function

    Private Function SetNeedtoExecuteDb(val As String) As String
        ConfigOpt.Reload()

        ConfigOpt.SetOption("NeedExecuteDB", val)

        ConfigOpt.Store()
    End Function


#End Region

    ''' <summary>
    ''' Pending steps of the current install or update. Each step calls DoTask when it is done,
    ''' either directly or from a download completion handler.
    ''' </summary>
    Private _queue As New Queue(Of OutputProcessTask)

    ''' <summary>
    ''' In the queued flows, an empty queue is the only place where Completed is raised. Each step
    ''' is invoked with all three arguments; steps that need fewer ignore the rest, and arguments
    ''' left unset arrive as Nothing. Because steps call back into DoTask, synchronous steps nest on
    ''' the same call stack.
    ''' </summary>
    Private Sub DoTask()
        If _queue.Count = 0 Then
            RaiseStatusChange(String.Empty)
            RaiseCompleted()
        Else
            RaiseMinProgressValue(0)

            Dim task As OutputProcessTask = _queue.Dequeue

            RaiseStatusChange(task.StatusMessage)

            System.Windows.Forms.Application.DoEvents()

            task.OutputTask.Invoke(task.Arg1, task.Arg2, task.Arg3)
        End If
    End Sub

    ''' <summary>
    ''' An unknown service name stops nothing, but the task still reports its progress and continues
    ''' the queue.
    ''' </summary>
    Private Sub StopService(ByVal serviceName As String, ByVal arg2 As String, ByVal arg3 As String)
        RaiseMaxProgressValue(2)
        RaiseEvent SetProgressValue(1)

        Dim instance As New OutputServices

        Select Case serviceName
            Case "Apache"
                instance.StopApacheService(ModCommon.PLUGIN_HOST)
            Case "MySQL"
                instance.StopMySQLService(ModCommon.PLUGIN_HOST)
        End Select

        RaiseEvent SetProgressValue(2)

        DoTask()
    End Sub

    Private Sub StartService(ByVal serviceName As String, ByVal arg2 As String, ByVal arg3 As String)
        RaiseMaxProgressValue(2)
        RaiseEvent SetProgressValue(1)

        Dim instance As New OutputServices

        Select Case serviceName
            Case "Apache"
                instance.StartApacheServer()
            Case "MySQL"
                instance.StartMySQLServer()
        End Select

        RaiseEvent SetProgressValue(2)

        DoTask()
    End Sub

    ''' <summary>
    ''' Clears the update state after the downloads, so NewVersionAvailable reports False and the
    ''' download list is empty.
    ''' </summary>
    Private Sub SetConfigOpt(ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String)
        ConfigOpt.Reload()

        ConfigOpt.SetOption("VersionAvailable", False)
        ConfigOpt.SetOption("NewVersionMessage", String.Empty)
        ConfigOpt.SetOption("DownloadPath", String.Empty)

        ConfigOpt.Store()

        DoTask()
    End Sub

    Private Sub SetDownloadConfigOpt(ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String)
        ConfigOpt.Reload()

        ConfigOpt.SetOption("Downloaded", "True")

        ConfigOpt.Store()

        DoTask()
    End Sub

    ''' <summary>
    ''' Runs Init(False) because the StartService tasks have already started the servers. Its
    ''' progress steps advance _progressValue, while this task's own values of 1 and 2 are absolute.
    ''' </summary>
    Private Sub InitWall(ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String)
        RaiseMaxProgressValue(2)

        Init(False)

        RaiseEvent SetProgressValue(1)

        ModCommon.UpdatePluginToAll()

        RaiseEvent SetProgressValue(2)

        DoTask()
    End Sub

End Class
