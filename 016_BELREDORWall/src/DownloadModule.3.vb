Imports BELREDOR.Plugin

Partial Public Class DownloadModule

    ''' <summary>
    ''' Step counter used by RaiseProgressValue. The queued tasks bypass it and raise absolute
    ''' values against their own maxima, while Init still advances it.
    ''' </summary>
    Private _progressValue As Short

    ''' <summary>
    ''' Queue task for one archive: the bar is rescaled to 100 and the helper's progress goes
    ''' straight to it. The queue moves on only from OnDownloadCompleted, so if the helper never
    ''' raises DownloadCompleted, the remaining tasks never run.
    ''' </summary>
    Private Sub DownloadFile(ByVal downloadPath As String, ByVal subFolder As String, ByVal queryString As String)
        RaiseMaxProgressValue(100)

        Dim dlHelper As New DownloadHelper

        AddHandler dlHelper.DownloadProgress, AddressOf OnDownloadProgress
        AddHandler dlHelper.DownloadCompleted, AddressOf OnDownloadCompleted

        dlHelper.DownloadAndExtractFile(downloadPath, subFolder, queryString, "", "")
    End Sub

    ''' <summary>
    ''' CShort narrows the helper's Integer progress for the Short-typed event.
    ''' </summary>
    Private Sub OnDownloadProgress(progress As Integer)
        RaiseEvent SetProgressValue(CShort(progress))
    End Sub

    ''' <summary>
    ''' Unsubscribes from the same helper instance before continuing, so that helper's events no
    ''' longer reach this module.
    ''' </summary>
    Private Sub OnDownloadCompleted(dHelper As DownloadHelper, downloadedPath As String, arg1 As String, arg2 As String)
        RemoveHandler dHelper.DownloadProgress, AddressOf OnDownloadProgress
        RemoveHandler dHelper.DownloadCompleted, AddressOf OnDownloadCompleted

        DoTask()
    End Sub

    Private Function GetWindowsInstallerProducts() As Object
        Dim productInstaller As Object = CreateObject("WindowsInstaller.Installer")
        Return productInstaller.Products
    End Function

    ''' <summary>
    ''' Obtains the Windows Installer product list through late-bound COM and compares the code with
    ''' each entry using VB's = operator, returning on the first match.
    ''' </summary>
    Private Function CheckProductInstalledOrNot(ByVal productCode As String) As Boolean
        Dim products As Object = GetWindowsInstallerProducts()

        'Iterate through all installed products
        For Each sProduct As String In products
            Console.WriteLine(sProduct)

            If productCode = sProduct Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Sub VPPDownloadFile(ByVal downloadPath As String, ByVal arguments As String, ByVal statusMessage As String)
        RaiseMaxProgressValue(100)

        Dim dlHelper As New DownloadHelper

        AddHandler dlHelper.DownloadProgress, AddressOf OnDownloadProgress
        AddHandler dlHelper.DownloadCompleted, AddressOf OnVCCDownloadCompleted

        dlHelper.DownloadAndExtractFile(downloadPath, "", "", arguments, statusMessage)
    End Sub

    ''' <summary>
    ''' Installs the downloaded redistributable before continuing the queue, so the next task waits
    ''' until the installer exits.
    ''' </summary>
    Private Sub OnVCCDownloadCompleted(dHelper As DownloadHelper, downloadedPath As String, arg1 As String, arg2 As String)
        RemoveHandler dHelper.DownloadProgress, AddressOf OnDownloadProgress
        RemoveHandler dHelper.DownloadCompleted, AddressOf OnVCCDownloadCompleted

        DeployApplication(downloadedPath, arg1, arg2)

        DoTask()
    End Sub

    ''' <summary>
    ''' Three-step bar: 0 before the start, 1 once the process has started, 2 after it exits.
    ''' UseShellExecute is False, so the downloaded file must be directly executable.
    ''' </summary>
    Private Sub DeployApplication(ByVal msiFilename As String, ByVal arg1 As String, ByVal arg2 As String)
        RaiseMaxProgressValue(2)

        If Not String.IsNullOrEmpty(arg2) Then
            RaiseStatusChange(arg2)
        End If

        RaiseEvent SetProgressValue(0)

        Using myProcess As New Process()
        Dim startInfo As New ProcessStartInfo

        startInfo.FileName = msiFilename
        startInfo.Arguments = arg1
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.WindowStyle = ProcessWindowStyle.Hidden

        myProcess.StartInfo = startInfo
        myProcess.Start()

        RaiseEvent SetProgressValue(1)

        myProcess.WaitForExit()
        End Using

        RaiseEvent SetProgressValue(2)

        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
