Public Class ReconnectOperator
    Public ServerUserId As Long
    Public UserName As String
    Public Password As String
    ''' <summary>
    ''' Every new entry starts as Closed.
    ''' </summary>
    Public Status As ConnectionState = ConnectionState.Closed
End Class
