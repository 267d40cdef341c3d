Imports System.Diagnostics
Imports System.Reflection
Imports System.Net.Sockets
Imports BELREDOR.CALTANIA
Imports Xunit

''' <summary>
''' The server program (024) as the README starts it: a copy of its output folder with the shipped ls.cfg, run
''' under Mono; 017's client signs in to its client listener (NonSSL: 127.0.0.1:14120).
''' </summary>
Public Class ServerProcess
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "server-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _process As Process

    Public Sub New()
        Dim bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "024_BELREDOR", "src", "bin", "Debug"))
        For Each f In Directory.GetFiles(bin, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(Folder, f.Substring(bin.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(f, target)
        Next
        ' A fresh database: the server makes it from ls.cfg.
        IO.File.Delete(Path.Combine(Folder, "DraleZa.db3"))
        Dim psi As New ProcessStartInfo("mono", "BELREDOR.Server.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        _process = Process.Start(psi)
        Dim until = Date.Now.AddSeconds(90)
        While Not Listens() AndAlso Date.Now < until
            Threading.Thread.Sleep(500)
        End While
    End Sub

    Public Shared Function Listens() As Boolean
        Try
            Using c As New TcpClient()
                c.Connect("127.0.0.1", 14120)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A user of a company, made the way a directory sign-in makes one (LSDb.CreateCompanyAndUser), with a password
    ''' set as the Web API sets it. (The default admin belongs to no company, and Login_Process needs one.)
    ''' </summary>
    Public Function CompanyUser(name As String, Optional company As String = "Acme") As String
        Return CompanyUser(Folder, name, company)
    End Function

    Public Shared Function CompanyUser(serverFolder As String, name As String, company As String) As String
        Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(serverFolder, "DraleZa.db3")))
        If db.GetUser(name) Is Nothing Then
            Dim create = GetType(LSDb).GetMethod("CreateCompanyAndUser", BindingFlags.NonPublic Or BindingFlags.Instance)
            Assert.True(CBool(create.Invoke(db, New Object() {name, company, "Sales", name & "@acme.test"})))
            db.UpdatePassword(db.GetUser(name).UserID, name & "-pw")
        End If
        Return name
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(10000)
    End Sub
End Class

