''' <summary>
''' Makes random keys of KeyChars characters from KeyLetters and KeyNumbers (written from
''' modCommon.RandomPassword, its caller).
''' </summary>
Public Class RandomKeyGenerator
    Public Property KeyLetters As String
    Public Property KeyNumbers As String
    Public Property KeyChars As Integer

    Private Shared ReadOnly _random As New Random()

    Public Function Generate() As String
        Dim chars = KeyLetters & KeyNumbers
        Dim sb As New StringBuilder()
        SyncLock _random
            For i = 1 To KeyChars
                sb.Append(chars(_random.Next(chars.Length)))
            Next
        End SyncLock
        Return sb.ToString()
    End Function
End Class
