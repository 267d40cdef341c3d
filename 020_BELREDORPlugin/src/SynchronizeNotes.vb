' Request and response shapes for the notes API. Json.NET serialises the lowercase
' SynchronizeNotes properties under their own names, so renaming them changes the wire format.
Imports BELREDOR.OMDB.DTO
Imports OM.PacketProcessor

Namespace BELREDOR.Plugin
Public Class SynchronizeNotes

    Public Property revision As Integer
    Public Property userid As Integer
    Public Property notes As List(Of Notes)
    Public Property deletednotes As List(Of String)

End Class

Public Class SynchronizeBothNotes

    Public Revision As Long
    Public Notes As List(Of OMDB.DTO.Notes)
    Public SharedRevision As Long
    Public SharedNotes As List(Of OMDB.DTO.Notes)

End Class
End Namespace
