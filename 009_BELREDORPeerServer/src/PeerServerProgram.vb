Imports System.Net

' The peer-server program, which nothing else starts: the LAN chat server on PEER_SERVER_PORT and
' its file proxy on PEER_FILE_SERVER_PORT. Its PeerServer folder (offline messages, chat logs) is
' made under the folder given as the first argument, else under the program's folder. A second
' argument is the address the file proxy is offered at, in place of this machine's LAN address.
Module PeerServerProgram
    Private _chatListener As XmppListener
    Private _fileListener As SSListener

    Sub Main(ByVal args As String())
        ModCommon.Init(If(args.Length > 0, args(0), AppDomain.CurrentDomain.BaseDirectory))
        If args.Length > 1 Then LOCAL_IP_ADDRESS = args(1)
        _chatListener = New XmppListener()
        _chatListener.StartListen(New IPEndPoint(IPAddress.IPv6Any, PEER_SERVER_PORT), AddressOf PeerActions.ProcessAnonymousData)
        _fileListener = New SSListener()
        _fileListener.Init()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
