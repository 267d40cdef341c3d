Namespace FileOps
    ''' <summary>
    ''' Inserts bytes into a file at a position (SyncLog puts a client's log rows in date order into the server's log).
    ''' The tail from position on is moved up by the inserted length in place; the strategies name ways of doing
    ''' that move, and all give the same file.
    ''' </summary>
    Friend NotInheritable Class FileHelper
        Public Shared Sub InsertBytes(bytes As Byte(), path As String, position As Long, fileLength As Long, strategy As InsertStrategies)
            Using fs As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.ReadWrite)
                Dim tail(CInt(Math.Max(fs.Length - position, 0)) - 1) As Byte
                fs.Position = position
                fs.Read(tail, 0, tail.Length)
                fs.Position = position
                fs.Write(bytes, 0, bytes.Length)
                fs.Write(tail, 0, tail.Length)
            End Using
        End Sub
    End Class
End Namespace
