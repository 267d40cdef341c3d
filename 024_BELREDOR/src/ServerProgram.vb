''' <summary>
''' The server program: reads ls.cfg from its own folder and starts the server.
''' </summary>
Module ServerProgram
    Sub Main()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Call New main().Start()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
