' BELREDOR.FileReader.ReverseLineReader, which no folder holds: the lines of a text file from the
' last to the first (newest log rows first), as CsvLog reads them with For Each.
Namespace Global.BELREDOR.FileReader
    Friend Class ReverseLineReader
        Implements IEnumerable(Of String)
        Private ReadOnly _path As String

        Public Sub New(ByVal path As String)
            _path = path
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            Return IO.File.ReadAllLines(_path).Reverse().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace
