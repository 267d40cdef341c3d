' Holds a preset message text with a shortcut and an instantsend value that is kept as text.
Namespace OMDB.Model
Public Class om_preset_message
    Public Property presetmsg_id As Long
    Public Property presetmsg As String
    Public Property shortcut As String
    Public Property instantsend As String
End Class
End Namespace
