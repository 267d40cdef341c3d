Imports System.Diagnostics
Imports System.Net.Sockets

''' <summary>
''' The server program (024) as the README starts it: a copy of its output folder with the shipped ls.cfg, run
''' under Mono; 017's client signs in to its client listener (NonSSL: 127.0.0.1:14120). A caller may prepare the
''' copied folder before the server starts, and start it again after Dispose (a restart on the same folder).
''' </summary>
Public Class ServerProcess
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "server-" & Guid.NewGuid().ToString("N"))
    Private _process As Process
    Private ReadOnly _port As Integer

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>port: the client listener to wait for (the shipped ls.cfg's is 127.0.0.1:14120).</summary>
    Friend Sub New(prepare As Action(Of String), Optional port As Integer = 14120)
        _port = port
        Dim bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "024_BELREDOR", "src", "bin", "Debug"))
        For Each f In Directory.GetFiles(bin, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(Folder, f.Substring(bin.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(f, target)
        Next
        ' A fresh database: the server makes it from ls.cfg.
        IO.File.Delete(Path.Combine(Folder, "DraleZa.db3"))
        If prepare IsNot Nothing Then prepare(Folder)
        Start()
    End Sub

    Public Sub Start()
        Dim psi As New ProcessStartInfo("mono", "BELREDOR.Server.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        _process = Process.Start(psi)
        Dim until = Date.Now.AddSeconds(90)
        While Not Listens(_port) AndAlso Date.Now < until
            Threading.Thread.Sleep(500)
        End While
    End Sub

    Public Shared Function Listens(Optional port As Integer = 14120) As Boolean
        Try
            Using c As New TcpClient()
                c.Connect("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(10000)
    End Sub
End Class
