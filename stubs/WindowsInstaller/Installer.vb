' Stand-in for the Windows Installer COM object "WindowsInstaller.Installer" (CreateObject in 016's
' DownloadModule.CheckProductInstalledOrNot). There is no COM and no Windows Installer here; the Visual C++
' runtimes the Wall's Windows bundle needs are not needed on this platform, so it lists them as installed.
<System.Runtime.InteropServices.ProgId("WindowsInstaller.Installer")>
Public Class Installer
    ''' <summary>The product codes of the installed products.</summary>
    Public ReadOnly Property Products As String()
        Get
            Dim vc = BELREDOR.Plugin.ModCommon.VCREDIST
            Return Enumerable.Range(0, vc.GetLength(0)).Select(Function(i) vc(i, 1)).ToArray()
        End Get
    End Property
End Class
