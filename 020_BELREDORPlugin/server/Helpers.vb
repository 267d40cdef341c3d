Imports System.ServiceProcess

Namespace BELREDOR.Plugin
''' <summary>Server-side plug-in events (the client's notes events are in ../src/EventHandlers.vb).</summary>
Public Class EventHandlers
    ''' <summary>A plug-in's notification (INotificationModule) changed; the argument is its assembly path.</summary>
    Public Shared Event NotificationChange(assemblyPath As String)

    Public Shared Sub RaiseNotificationChange(assemblyPath As String)
        RaiseEvent NotificationChange(assemblyPath)
    End Sub
End Class

''' <summary>Reads an INI file of [section] and key=value lines.</summary>
Public Class IniFile
    Private ReadOnly _path As String

    Public Sub New(path As String)
        _path = path
    End Sub

    Public Function Read(key As String, section As String, defaultValue As String) As String
        If Not IO.File.Exists(_path) Then Return defaultValue
        Dim current As String = ""
        For Each line As String In IO.File.ReadAllLines(_path)
            Dim l As String = line.Trim()
            If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                current = l.Substring(1, l.Length - 2)
            ElseIf l.Contains("=") AndAlso String.Equals(current, section, StringComparison.OrdinalIgnoreCase) Then
                Dim i As Integer = l.IndexOf("="c)
                If String.Equals(l.Substring(0, i).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return l.Substring(i + 1).Trim()
            End If
        Next
        Return defaultValue
    End Function
End Class

Public Enum KnownFolder
    ProgramData
    MusicLibrary
End Enum

Public NotInheritable Class KnownFolders
    Public Shared Function GetPath(folder As KnownFolder) As String
        If folder = KnownFolder.MusicLibrary Then Return Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    End Function
End Class

''' <summary>Windows services of the bundled Apache/MySQL/Obo, through ServiceController and sc.exe.</summary>
Public NotInheritable Class Service
    Public Shared Function CheckServiceRunning(serviceName As String) As Boolean
        Try
            Using sc As New ServiceController(serviceName)
                Return sc.Status = ServiceControllerStatus.Running
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function InstallService(serviceName As String, displayName As String, description As String, exePath As String, failureBatchFile As String) As Boolean
        If Not RunSc(String.Format("create ""{0}"" binPath= ""{1}"" start= auto DisplayName= ""{2}""", serviceName, exePath.Replace("""", "\"""), displayName)) Then Return False
        RunSc(String.Format("description ""{0}"" ""{1}""", serviceName, description))
        If Not String.IsNullOrEmpty(failureBatchFile) Then RunSc(String.Format("failure ""{0}"" reset= 0 command= ""{1}"" actions= run/5000", serviceName, failureBatchFile))
        Return True
    End Function

    Public Shared Sub UninstallService(serviceName As String)
        RunSc(String.Format("delete ""{0}""", serviceName))
    End Sub

    Private Shared Function RunSc(arguments As String) As Boolean
        Try
            Using p As Process = Process.Start(New ProcessStartInfo("sc.exe", arguments) With {.UseShellExecute = False, .CreateNoWindow = True})
                p.WaitForExit()
                Return p.ExitCode = 0
            End Using
        Catch ex As Exception
            DebugLog.Write("RunSc", ex)
            Return False
        End Try
    End Function
End Class
End Namespace
