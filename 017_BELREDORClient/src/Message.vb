''' <summary>
''' Wraps a byte buffer with a read position: Offset marks how far it has been consumed, and
''' Remaining counts the bytes after it.
''' </summary>
Public Class Message
    Private _buffer() As Byte
    Public Property Buffer() As Byte()
        Get
            Return _buffer
        End Get
        Set(ByVal value() As Byte)
            _buffer = value
        End Set
    End Property

    Private _offset As Integer = 0
    Public Property Offset() As Integer
        Get
            Return _offset
        End Get
        Set(ByVal value As Integer)
            _offset = value
        End Set
    End Property

    Public ReadOnly Property Remaining() As Integer
        Get
            Return _buffer.Length - _offset
        End Get
    End Property

    Public Property Length() As Integer
        Get
            Return _buffer.Length
        End Get
        Set(ByVal value As Integer)
            ' Keeps the leading bytes; growing pads with zeros, shrinking drops the tail.
            ReDim Preserve _buffer(value - 1)
        End Set
    End Property


    ''' <summary>
    ''' Copies the received slice, so later reuse of buf doesn't affect this message.
    ''' </summary>
    Public Sub New(ByVal buf() As Byte, ByVal bufferOffset As Integer, ByVal bytesReceived As Integer)
        ReDim _buffer(bytesReceived - 1)
        System.Buffer.BlockCopy(buf, bufferOffset, _buffer, 0, bytesReceived)
    End Sub

    ''' <summary>
    ''' Keeps the caller's array itself, so a change made through either side shows in both.
    ''' </summary>
    Public Sub New(ByVal buffer() As Byte)
        _buffer = buffer
    End Sub

    Public Sub New(ByVal s As String)
        _buffer = Func.StringToBytes(s)
    End Sub

    Public Sub New(ByVal buffersize As Integer)
        ReDim _buffer(buffersize - 1)
    End Sub
End Class
