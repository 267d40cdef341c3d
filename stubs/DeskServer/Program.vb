' Stand-in for the Desk ticket server (see DeskServer.vbproj): start with
'   mono DeskServer.exe [tcpPort=8089] [httpPort=8234] [filesFolder=./files]
' and point the Desk at it with the server "127.0.0.1:8089" (DeskModule Init/Enabled arg1).
Public Module Program
    Public Sub Main(args As String())
        Dim tcpPort As Integer = If(args.Length > 0, CInt(args(0)), 8089)
        Dim httpPort As Integer = If(args.Length > 1, CInt(args(1)), 8234)
        Dim folder As String = If(args.Length > 2, args(2), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "files"))
        Dim server As New TicketServer(DeskStore.Sample(), folder)
        server.Start(tcpPort, httpPort)
        Console.WriteLine("Desk ticket server stand-in on 127.0.0.1:{0} (files: http://127.0.0.1:{1}/)", server.TcpPort, server.HttpPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
