Imports System.Diagnostics
Imports System.Reflection
Imports System.Net.Sockets
Imports BELREDOR.CALTANIA
Imports Xunit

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
        ' The server keeps its company's client settings cache under ApplicationData (XDG_CONFIG_HOME): its own folder,
        ' so a server of an earlier test's company does not hand its cache to this one.
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = Folder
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

    ''' <summary>The server manager (029) run in the server's folder (its build beside the server's), as the README starts it:
    ''' the lines it writes.</summary>
    Public Function RunServerManager(ParamArray args As String()) As String()
        Dim bin = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "029_ServerManager", "src", "bin", "Debug"))
        For Each f In Directory.GetFiles(bin).Where(Function(x) Not IO.File.Exists(Path.Combine(Folder, Path.GetFileName(x))))
            IO.File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        Dim psi As New ProcessStartInfo("mono", "BELREDOR.ServerManager.exe " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = Folder
        Using p = Process.Start(psi)
            Dim lines = p.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            p.WaitForExit()
            Return lines
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(10000)
    End Sub

    ''' <summary>
    ''' A user of a company (by default the server's first, from its initial data), made the way a directory sign-in
    ''' with company attributes makes one (LSDb.CreateCompanyAndUser), with a password set as the Web API sets it.
    ''' (The default admin belongs to no company, and Login_Process needs one.)
    ''' </summary>
    Friend Shared Function CompanyUser(serverFolder As String, name As String, Optional company As String = "Default") As String
        Dim db As New LSDb(LSDb.SQLiteConnectionString(Path.Combine(serverFolder, "DraleZa.db3")))
        If db.GetUser(name) Is Nothing Then
            Dim create = GetType(LSDb).GetMethod("CreateCompanyAndUser", BindingFlags.NonPublic Or BindingFlags.Instance)
            Assert.True(CBool(create.Invoke(db, New Object() {name, company, "Sales", name & "@acme.test"})))
            db.UpdatePassword(db.GetUser(name).UserID, name & "-pw")
        End If
        Return name
    End Function

    ''' <summary>
    ''' Company users made in an AppDomain of their own, for tests that also run the client's data layer: the server's
    ''' (026) and the client's (012) each register their own EF configuration, and EF takes one per AppDomain.
    ''' </summary>
    Friend Shared Sub CompanyUsersApart(serverFolder As String, ParamArray names As String())
        ' Mono aborts when a domain builds its first EF model after other domains have (EF's convention sets): this one builds one first.
        Dim first As New System.Data.Entity.DbModelBuilder()
        Dim d = AppDomain.CreateDomain("server data", Nothing, AppDomain.CurrentDomain.SetupInformation)
        d.SetData("folder", serverFolder)
        d.SetData("names", names)
        d.DoCallBack(AddressOf MakeCompanyUsers)
        AppDomain.Unload(d)
    End Sub

    Private Shared Sub MakeCompanyUsers()
        For Each name In CType(AppDomain.CurrentDomain.GetData("names"), String())
            CompanyUser(CStr(AppDomain.CurrentDomain.GetData("folder")), name)
        Next
    End Sub
End Class

''' <summary>The directory the server's sign-in asks (the shipped ls.cfg's LDAPHOSTNAME, 127.0.0.1:3890): slapd as
''' the README starts it, through stubs/Directory/directory.sh on a folder of its own, with the users of users.ldif.</summary>
Public Class DirectoryProcess
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "directory-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "Directory", "directory.sh"))
        Using p = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" ""{1}"" 3890", script, _folder)) With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Gone before the next test class starts its own directory on the same port.
        Using slapd = Process.GetProcessById(CInt(IO.File.ReadAllText(Path.Combine(_folder, "slapd.pid")).Trim()))
            slapd.Kill()
            slapd.WaitForExit(10000)
        End Using
    End Sub
End Class
