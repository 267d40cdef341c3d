' Data holder for a preset message; with no constructor, its strings start as Nothing.
Imports BELREDOR
Namespace OMDB.DTO
Public Class PresetMessage

#Region "Property"
    Public Property PresetMsgID As Long
    Public Property PresetMsg As String
    Public Property ShortcutKey As String
    Public Property InstantSend As String
#End Region

End Class
End Namespace
