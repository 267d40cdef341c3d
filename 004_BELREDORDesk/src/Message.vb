Public Class Message

    ''' <summary>
    ''' _buffer and _offset below are these auto-properties' implicit backing fields.
    ''' </summary>
    Public Property Buffer As Byte()
    Public Property Offset As Integer = 0
    Public ReadOnly Property Remaining() As Integer
        Get
            ' For a 1024-byte buffer with Offset 300 this gives 724.
            Return _buffer.Length - _offset
        End Get
    End Property

    Public Property Length() As Integer
        Get
            Return _buffer.Length
        End Get
        Set(ByVal value As Integer)
            ' Keeps the first value bytes; 0 gives an empty array.
            ReDim Preserve _buffer(value - 1)
        End Set
    End Property

    Public Sub New(ByVal buf As Byte(), ByVal bufferOffset As Integer, ByVal bytesReceived As Integer)
        ReDim _buffer(bytesReceived - 1)
        System.Buffer.BlockCopy(buf, bufferOffset, _buffer, 0, bytesReceived)
    End Sub

    Public Sub New(ByVal buffer As Byte())
        ' The caller's array is used as is, not copied.
        _buffer = buffer
    End Sub

    Public Sub New(ByVal s As String)
        _buffer = Common.Func.StringToBytes(s)
    End Sub

    Public Sub New(ByVal buffersize As Integer)
        ReDim _buffer(buffersize - 1)
    End Sub

End Class
