Imports BELREDOR.File
Imports BELREDOR.Common.Func

''' <summary>
''' Relays one FileTransfer's events to the mail form, marshalling each to the form's UI thread. It
''' registers in the form's FileWorkers table under the transfer's Hash and unregisters on
''' completion or once the form is gone.
''' </summary>
Public Class FileWorker

    Private _mailForm As frmMailDisplay
    ''' <summary>
    ''' This initial instance is replaced by the constructor's argument before any handler is
    ''' attached.
    ''' </summary>
    Private _fTransfer As New BELREDOR.File.FileTransfer
    Private _key As String

    ''' <summary>
    ''' Last reported percentage, set on the UI thread just before the form's UpdateProgressBar is
    ''' called.
    ''' </summary>
    Public Progress As Int16

    Public Sub New(ByVal mailForm As frmMailDisplay, ByVal fTransfer As BELREDOR.File.FileTransfer)
        ' The key is read from the argument, so a Nothing transfer throws here, before anything is
        ' registered.
        _key = fTransfer.Hash
        _mailForm = mailForm

        If _mailForm.FileWorkers Is Nothing Then _mailForm.FileWorkers = New Hashtable
        ' The bar resets only when this is the first worker in an empty table; Hashtable.Add then
        ' throws if the same Hash is already registered, leaving this worker without handlers.
        If _mailForm.FileWorkers.Count = 0 Then _mailForm.pbarFileAttachment.Value = 0
        _mailForm.FileWorkers.Add(_key, Me)

        _fTransfer = fTransfer

        SetFileHandler()
    End Sub

    Delegate Sub InvokeProgressCallback(ByVal val As Int16)
    Delegate Sub InvokeStatusChangeCallback(ByVal status As String)
    Delegate Sub InvokeFizeSizeChangeCallback(ByVal size As Long)
    Delegate Sub InvokeCompletedCallback()

    Private Sub SetFileHandler()
        Try
            AddHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            AddHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted
            AddHandler _fTransfer.FileStatus, AddressOf OnFileStatusChange
            AddHandler _fTransfer.FileSize, AddressOf OnFileSize
        Catch ex As Exception
            LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Detaches all four handlers so the transfer stops calling this worker; removing a key that is
    ''' absent does nothing.
    ''' </summary>
    Private Sub RemoveFileHandler()

        Try
            If _mailForm IsNot Nothing Then
                _mailForm.FileWorkers.Remove(_key)
            End If
            If _fTransfer Is Nothing Then Exit Sub
            RemoveHandler _fTransfer.FileProgress, AddressOf OnFileProgress
            RemoveHandler _fTransfer.FileCompleted, AddressOf OnFileCompleted
            RemoveHandler _fTransfer.FileStatus, AddressOf OnFileStatusChange
            RemoveHandler _fTransfer.FileSize, AddressOf OnFileSize
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Besides answering, it cleans up when the form is missing or disposed, so later events from
    ''' the transfer stop arriving.
    ''' </summary>
    Private Function IsValidForm() As Boolean

        Dim v = True
        If _mailForm Is Nothing Then v = False
        If v Then If _mailForm.IsDisposed Then v = False

        If Not v Then RemoveFileHandler()

        Return v

    End Function

    Private Sub OnFileProgress(ByVal val As Int16)

        Try
            If IsValidForm() = False Then Exit Sub
            ' From a worker thread, the method re-runs itself on the UI thread through Invoke and
            ' waits; that second call takes the Else branch.
            If _mailForm.InvokeRequired Then
                Dim d As New InvokeProgressCallback(AddressOf OnFileProgress)
                _mailForm.Invoke(d, New Object() {val})
            Else
                Progress = val
                _mailForm.UpdateProgressBar()
            End If
        Catch ex As Exception
            ' A form disposed between the check and Invoke surfaces here; the message match
            ' triggers cleanup instead of logging.
            If ex.Message.Contains("Cannot access a disposed object") Then
                RemoveFileHandler()
            Else
                LogData(ex)
            End If
        End Try

    End Sub

    Private Sub OnFileStatusChange(ByVal status As String)
        Try
            If IsValidForm() = False Then Exit Sub
            ' Only the marshalling is done; once on the UI thread the handler returns without
            ' updating the form.
            If _mailForm.InvokeRequired Then
                Dim d As New InvokeStatusChangeCallback(AddressOf OnFileStatusChange)
                _mailForm.Invoke(d, New Object() {status})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OnFileSize(ByVal size As Long)
        Try
            If IsValidForm() = False Then Exit Sub
            If _mailForm.InvokeRequired Then
                Dim d As New InvokeFizeSizeChangeCallback(AddressOf OnFileSize)
                _mailForm.Invoke(d, New Object() {size})
            End If
        Catch ex As Exception
            LogData(ex)
        End Try


    End Sub

    Private Sub OnFileCompleted()
        Try
            If IsValidForm() = False Then Exit Sub
            If _mailForm.InvokeRequired Then
                Dim d As New InvokeCompletedCallback(AddressOf OnFileCompleted)
                _mailForm.Invoke(d)
            Else
                ' The file is opened, handlers are detached, then the form is told the path;
                ' _fTransfer is kept, so GetFullPath still works after detaching.
                OpenFile()
                RemoveFileHandler()
                _mailForm.DownloadFileCompleted(_fTransfer.GetFullPath)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Sub OpenFile()
        Try
            Dim fPath As String = _fTransfer.GetFullPath
            ' Launches the file with its associated program, only if it exists on disk; a launch
            ' failure is logged.
            If System.IO.File.Exists(fPath) Then System.Diagnostics.Process.Start(fPath)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
