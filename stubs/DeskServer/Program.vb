' Stand-in for the Desk ticket server and the visitor chat service (see DeskServer.vbproj): start with
'   mono DeskServer.exe [tcpPort=8089] [httpPort=8234] [filesFolder=./files] [chatPort=8088]
' and point the Desk at it with the server "127.0.0.1:8089" (DeskModule Init/Enabled arg1); the server half's
' desk.cfg "Server" option at "127.0.0.1:8088". A console line "name: text" is a visitor writing in the chat.
Public Module Program
    Public Sub Main(args As String())
        Dim tcpPort As Integer = If(args.Length > 0, CInt(args(0)), 8089)
        Dim httpPort As Integer = If(args.Length > 1, CInt(args(1)), 8234)
        Dim folder As String = If(args.Length > 2, args(2), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "files"))
        Dim chatPort As Integer = If(args.Length > 3, CInt(args(3)), 8088)
        Dim store = DeskStore.Sample()
        Dim server As New TicketServer(store, folder)
        server.Start(tcpPort, httpPort)
        Dim chat As New ChatService(store)
        chat.Start(chatPort)
        Console.WriteLine("Desk ticket server stand-in on 127.0.0.1:{0} (files: http://127.0.0.1:{1}/), chat service on 127.0.0.1:{2}", server.TcpPort, server.HttpPort, chat.Port)
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim i = line.IndexOf(":"c)
            If i > 0 Then
                Dim name = line.Substring(0, i).Trim(), text = line.Substring(i + 1).Trim()
                Dim c = chat.FindChat(name)
                If c Is Nothing Then chat.StartChat(name, "", text) Else chat.VisitorSays(c.Id, text)
            End If
            line = Console.ReadLine()
        End While
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
