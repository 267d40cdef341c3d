''' <summary>
''' Holds a key, a name and a photo together as one plain data record.
''' </summary>
Public Class CustomDataGridViewDetail
    Public Key As String
    Public Name As String
    Public Photo As Image
End Class
