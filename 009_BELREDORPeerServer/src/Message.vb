Imports BELREDOR.Common.Func

Friend Class Message

    Public Property Buffer() As Byte()

    Public Property Offset() As Integer

    ''' <summary>
    ''' Counts the bytes from Offset to the end. The send path advances Offset until one send covers
    ''' all of them.
    ''' </summary>
    Public ReadOnly Property Remaining() As Integer
        Get
            Return Buffer.Length - Offset
        End Get
    End Property

    Public Property Length() As Integer
        Get
            Return Buffer.Length
        End Get
        Set(ByVal value As Integer)
            ' Resizes the array while keeping its leading bytes, for example from 1024 to 300
            ' after a receive. Remaining changes with it.
            ReDim Preserve _Buffer(value - 1)
        End Set
    End Property

    Public Sub New(ByVal buf As Byte(), ByVal bufferOffset As Integer, ByVal bytesReceived As Integer)
        ReDim _Buffer(bytesReceived - 1)
        System.Buffer.BlockCopy(buf, bufferOffset, _Buffer, 0, bytesReceived)
    End Sub

    Public Sub New(ByVal buffer() As Byte)
        ' Stores the given array itself, so later changes to that array show through.
        _Buffer = buffer
    End Sub

    Public Sub New(ByVal s As String)
        _Buffer = StringToBytes(s)
    End Sub

    Public Sub New(ByVal buffersize As Integer)
        ' Creates a zero-filled array of buffersize bytes, used as a receive buffer.
        ReDim _Buffer(buffersize - 1)
    End Sub

End Class
