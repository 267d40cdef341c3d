''' <summary>
''' Reads a log file line by line and tells the byte offset just after the last line read
''' (SyncLog.ProcessFile finds where to insert rows from it). Lines end with LF or CRLF; text is UTF-8.
''' </summary>
Public Class StreamLineReader
    Implements IDisposable
    Private ReadOnly _stream As IO.Stream
    Private _position As Long

    Public Sub New(stream As IO.Stream)
        _stream = stream
    End Sub

    Public ReadOnly Property CurrentPosition As Long
        Get
            Return _position
        End Get
    End Property

    ''' <summary>The next line without its line break, or Nothing at the end.</summary>
    Public Function ReadLine() As String
        Dim bytes As New List(Of Byte)
        Dim b = _stream.ReadByte()
        If b < 0 Then Return Nothing
        Do While b >= 0
            _position += 1
            If b = 10 Then Exit Do
            bytes.Add(CByte(b))
            b = _stream.ReadByte()
        Loop
        If bytes.Count > 0 AndAlso bytes(bytes.Count - 1) = 13 Then bytes.RemoveAt(bytes.Count - 1)
        Return Text.Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _stream.Dispose()
    End Sub
End Class
